using System.Collections.Generic;

namespace SbrConnectUtilsLib.HIA.v1
{
    // The AAG batch-lodge payload: one pay event with its payee records, and the software that lodges it.
    public class BatchLodgeRequest<TPayEvnt, TPayEvntEmp>
    {
        public string ServiceType { get; set; }
        public string ProductId { get; set; }
        public string SoftwareSubscriptionId { get; set; }
        public string BmsName { get; set; }
        public string BmsVersion { get; set; }
        public string BmsVendor { get; set; }
        public TPayEvnt PayEvnt { get; set; }
        public List<TPayEvntEmp> PayEvntEmps { get; set; }
    }
}
