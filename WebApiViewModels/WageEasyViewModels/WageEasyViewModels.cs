using System;

// WageEasy view models of the suite's web API.
// Each view holds the members the client reads and the key and filter fields its routes name.
namespace WebApiViewModels.WageEasyViewModels
{
    public class WeChangeEmployeeView
    {
        public int WeChangeEmployeeId { get; set; }
        public string ChangeStatus { get; set; }
    }

    public class WeChangeEmployeeStatusUpdateView
    {
        public int WeChangeEmployeeId { get; set; }
        public string ChangeStatus { get; set; }
    }
}
