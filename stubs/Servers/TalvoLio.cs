// Stand-in for the TalvoLio web service, under /talvolio/: the DataLoader version it was started
// with (setting TalvoLio:Version) as a JSON string, and whether a token belongs to a registered
// DataLoader, answered from the tokens it was started with (TalvoLio:Tokens, comma-separated).
public static class TalvoLio
{
    public static void Map(WebApplication app, IConfiguration settings)
    {
        var tokens = (settings["Tokens"] ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries);
        app.MapGet("/talvolio/dataloader/version", () => Results.Json(settings["Version"] ?? "1.0.0"));
        app.MapGet("/talvolio/dataloader/token/{token}", (string token) => tokens.Contains(token) ? "true" : "false");
    }
}
