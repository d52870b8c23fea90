// Stand-in for the SuperChoice STP gateway, under /superchoice/. It checks Basic auth
// (SuperChoice:User, SuperChoice:Password) and the X-Client-ID and X-Product-ID headers
// (SuperChoice:ClientId, SuperChoice:ProductId); it takes a payrollReportingRequest (a PAYEVNT
// record and its PAYEVNTEMP records), answers payrollReportingResponse XML with a message id that
// it remembers, and later the result of that message (X-Message-ID). A payload it cannot read
// gets 400 with a response body; an unknown message 404; wrong credentials 401.
using System.Security;
using System.Text;
using System.Xml.Linq;

public static class SuperChoice
{
    public static void Map(WebApplication app, IConfiguration settings)
    {
        var basic = "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(settings["User"] + ":" + settings["Password"]));
        var messages = new System.Collections.Concurrent.ConcurrentDictionary<string, int>();

        bool Refused(HttpRequest r) => r.Headers.Authorization != basic || r.Headers["X-Client-ID"] != settings["ClientId"] || r.Headers["X-Product-ID"] != settings["ProductId"];

        app.MapGet("/superchoice/authenticateCredential", (HttpRequest r) =>
            Refused(r) ? Results.Unauthorized() : Response(200, null, "SUCCESSFUL", "Credentials accepted"));

        app.MapPost("/superchoice/{endpoint}", async (HttpRequest r, string endpoint) =>
        {
            if (Refused(r))
                return Results.Unauthorized();
            if (!new[] { "payrollReporting", "payrollReportingUpdate", "payrollReportingPreSubmission", "payrollReportingUpdatePreSubmission" }.Contains(endpoint))
                return Results.NotFound();
            int payees;
            try
            {
                var request = XElement.Parse(await new StreamReader(r.Body).ReadToEndAsync());
                if (request.Name != "payrollReportingRequest" || !request.Elements().Any(e => e.Name.LocalName.StartsWith("PAYEVNT0")))
                    throw new FormatException("no PAYEVNT record in a payrollReportingRequest");
                payees = request.Elements().Count(e => e.Name.LocalName.StartsWith("PAYEVNTEMP"));
                if (payees == 0)
                    throw new FormatException("no PAYEVNTEMP record");
            }
            catch (Exception e)
            {
                return Response(400, null, "ERROR", "The payload could not be read: " + e.Message);
            }
            var id = Guid.NewGuid().ToString();
            messages[id] = payees;
            return Response(200, id, "RECEIVED", $"{payees} payee records received by {endpoint}");
        });

        app.MapGet("/superchoice/payrollReportingResult", (HttpRequest r) =>
        {
            if (Refused(r))
                return Results.Unauthorized();
            string id = r.Headers["X-Message-ID"];
            return messages.TryGetValue(id ?? "", out var payees)
                ? Response(200, id, "SUCCESSFUL", $"{payees} payee records lodged with the ATO")
                : Results.NotFound("Unknown message " + id);
        });
    }

    static IResult Response(int status, string messageId, string messageStatus, string description) =>
        Results.Content($"<payrollReportingResponse><messageId>{messageId}</messageId><messageStatus>{messageStatus}</messageStatus>"
            + $"<statusDescription>{SecurityElement.Escape(description)}</statusDescription></payrollReportingResponse>", "application/xml", Encoding.UTF8, status);
}
