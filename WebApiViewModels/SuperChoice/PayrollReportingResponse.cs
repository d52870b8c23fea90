namespace WebApiViewModels.SuperChoice
{
    // The SuperChoice gateway's answer to a payroll report, an update or a result query.
    public class payrollReportingResponse
    {
        public string messageId { get; set; }
        public messageStatus messageStatus { get; set; }
        public string statusDescription { get; set; }
    }

    public enum messageStatus
    {
        RECEIVED,
        INPROGRESS,
        SUCCESSFUL,
        FAILED,
        ERROR,
        REPORTEXPORTED
    }
}
