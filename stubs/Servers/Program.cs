// Stand-in server for the outside services this suite talks to; none of them can be had here.
// Each service answers under its own path prefix, from what it was sent and what it stored:
//   /talvolio/  the TalvoLio web service (TalvoLio.cs)
//   /webapi/    the suite's web API (WebApi.cs)
//   /superchoice/  the SuperChoice STP gateway (SuperChoice.cs)
//   /aag/       the Access ATO Gateway (Aag.cs)
// Start: dotnet run --project stubs/Servers -- --urls http://127.0.0.1:5080 [settings, see README]
var app = StandInServer.Create(args);
app.Run();

public static class StandInServer
{
    public static WebApplication Create(string[] args)
    {
        var builder = WebApplication.CreateBuilder(args);
        builder.Logging.SetMinimumLevel(LogLevel.Warning);
        var app = builder.Build();
        TalvoLio.Map(app, app.Configuration.GetSection("TalvoLio"));
        WebApi.Map(app, app.Configuration.GetSection("WebApi"));
        SuperChoice.Map(app, app.Configuration.GetSection("SuperChoice"));
        Aag.Map(app, app.Configuration.GetSection("Aag"));
        return app;
    }
}
