namespace WebAPIConnectLib
{
    public delegate void LogErrorHandler(string errorMessage);

    // The minimum payroll and service versions the web API gives for a service.
    public struct SerInfo
    {
        public string MinPayrollVer;
        public string MinServiceVer;
    }
}
