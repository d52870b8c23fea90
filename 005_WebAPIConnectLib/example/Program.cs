// Calls a few jobs of the suite's web API through WebApiConnect.
// Usage: WebApiExample API-URL USER PASSWORD API-KEY   (e.g. the stand-in: http://127.0.0.1:5080/webapi/)
using System;
using WebAPIConnectLib;
using WebApiViewModels.ViewModels;

if (args.Length < 4)
{
    Console.WriteLine("Usage: WebApiExample API-URL USER PASSWORD API-KEY");
    return 1;
}
var api = new WebApiConnect(args[1], args[2], args[3], args[0]);
api.OnLogError += message => Console.WriteLine("Logged error: " + message);

Console.WriteLine("Connect: " + api.GetConnectApi());
var posted = api.PostChangeEmployeeViewHttpResponse(new ChangeEmployeeView { ChangeStatus = "Pending" });
Console.WriteLine("Posted change employee request: " + posted?.StatusCode());
foreach (var change in api.GetChangeEmployeeByStatus("Pending") ?? Array.Empty<ChangeEmployeeView>())
    Console.WriteLine($"  pending request {change.ChangeEmployeeId}");
api.PostLookupViewHttpResponse(new LookupView { Type = "State", Code = "NSW" });
Console.WriteLine("Lookup State/NSW found: " + (api.GetLookup("State", "NSW") != null));
return 0;
