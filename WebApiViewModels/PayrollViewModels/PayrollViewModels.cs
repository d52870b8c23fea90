using System;

// Payroll view models of the suite's web API.
// Each view holds the members the client reads and the key and filter fields its routes name.
namespace WebApiViewModels.PayrollViewModels
{
    public class LeaveApplicationRefView
    {
        public int LeaveApplicationId { get; set; }
        public string ReferenceNumber { get; set; }
    }

    public class EmployeeLeaveView
    {
        public int EmployeeLeaveId { get; set; }
        public string EmployeeCode { get; set; }
    }

    public class EmployeeLeaveForecastView
    {
        public int EmployeeLeaveId { get; set; }
        public string EmployeeCode { get; set; }
    }

    public class EmployeeView
    {
        public string EmployeeCode { get; set; }
        public DateTime LastChanged { get; set; }
        public DateTime? TerminationDate { get; set; }
    }

    public class EmployeeBasicView
    {
        public string EmployeeCode { get; set; }
    }

    public class PayAdvicePDFView
    {
        public int PayAdvicePDFId { get; set; }
        public string EmpCode { get; set; }
        public DateTime PeriodEndDate { get; set; }
    }

    public class PaymentSummaryPDFView
    {
        public int PaymentSummaryPDFId { get; set; }
        public string EmpCode { get; set; }
        public int FinancialYear { get; set; }
        public string Type { get; set; }
    }
}

namespace WebApiViewModels.PayrollViewModels
{
    // An STP submission of a pay event: its service type (PAYEVNT0003, PAYEVNT0004U, ...), its
    // SbrEnums.SbrHeaderStatus and the gateway's receipt (message or request) id.
    public class SbrHeader
    {
        public int SbrHeaderId { get; set; }
        public string ServiceType { get; set; }
        public int Status { get; set; }
        public string ReceiptId { get; set; }
    }
}
