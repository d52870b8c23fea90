// Runs one STP request as the payroll service does: ProcessRequest of SuperChoiceWorkFlow (SC) or AagWorkflow (AAG).
// Usage: SbrConnectExample SC|AAG auth|stp|FILE.xml HEADER-ID Meridian|WageEasy DATABASE
//   auth: AuthenticateCredential; stp: lodge or query the header; FILE.xml: export its payload (SC only).
//   DATABASE: the Meridian PostgreSQL database on 127.0.0.1 (role payroll/payroll, also its common
//   database) or the WageEasy SQLite file. Gateway credentials are those the README starts the stand-in with.
using System;
using SbrConnectLib;

if (args.Length < 5)
{
    Console.WriteLine("Usage: SbrConnectExample SC|AAG auth|stp|FILE.xml HEADER-ID Meridian|WageEasy DATABASE");
    return 1;
}
var parameters = new SuperChoiceParameters
{
    Gateway = Enum.Parse<SbrGateway>(args[0]), Environment = "test",
    Option = args[1] == "auth" ? SuperChoiceOption.AuthenticateCredential : SuperChoiceOption.StpProcess,
    FileName = args[1] is "auth" or "stp" ? "" : args[1], SbrHeaderId = int.Parse(args[2]), DbType = args[3], DbName = args[4],
    DbServerName = "127.0.0.1", DbUserName = "payroll", DbPassword = "payroll",
    CmnDbServerName = "127.0.0.1", CmnDbName = args[4], CmnDbUserName = "payroll", CmnDbPassword = "payroll",
    UserId = "stp-user", Password = "stp-pass", ClientId = "client-1", ProductId = "product-1",
    BmsName = "Payroll", BmsVendor = "Vendor", BmsVersion = "1.0", SoftwareSubscriptionId = "SUB-1",
    id1 = "abn", id2 = "device", id3 = "key", id4 = "secret"
};
McsExitCodes result = parameters.Gateway == SbrGateway.SC
    ? new SuperChoiceWorkFlow(parameters) { progLogs = Console.WriteLine }.ProcessRequest()
    : new AagWorkflow(parameters) { progLogs = Console.WriteLine }.ProcessRequest();
Console.WriteLine($"{parameters.Gateway} {parameters.ServiceType}: {result}");
return (int)result;
