using System;
using System.Configuration;
using System.Linq;
using Microsoft.AspNetCore.Builder;

/// <summary>
/// The payroll databases of PayrollDatabases and the stand-in gateways, on 127.0.0.1 and a free port;
/// Start() runs another stand-in with other settings.
/// </summary>
public sealed class GatewayFixture : IDisposable
{
    public const string User = "stp-user", Password = "stp-pass", ClientId = "client-1", ProductId = "product-1";
    public const string Id1 = "abn", Id2 = "device", Id3 = "key", Secret = "secret";
    public PayrollDatabases Db { get; } = new PayrollDatabases();
    public string Url { get; }
    readonly System.Collections.Generic.List<WebApplication> apps = new();

    public GatewayFixture()
    {
        Url = Start();
        SetUri("stp.testUri", Url + "superchoice/");
        SetUri("aag.testUri", Url + "aag/");
    }

    public string Start(params string[] settings)
    {
        var app = StandInServer.Create(new[] { "--urls", "http://127.0.0.1:0",
            "--SuperChoice:User=" + User, "--SuperChoice:Password=" + Password, "--SuperChoice:ClientId=" + ClientId, "--SuperChoice:ProductId=" + ProductId,
            "--Aag:Id1=" + Id1, "--Aag:Id2=" + Id2, "--Aag:Id3=" + Id3, "--Aag:Secret=" + Secret }.Concat(settings).ToArray());
        app.StartAsync().Wait();
        apps.Add(app);
        return app.Urls.First() + "/";
    }

    /// <summary>
    /// Points an app setting of the library (stp.testUri, aag.testUri) at a stand-in.
    /// </summary>
    public static void SetUri(string key, string value)
    {
        var config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
        config.AppSettings.Settings.Remove(key);
        config.AppSettings.Settings.Add(key, value);
        config.Save(ConfigurationSaveMode.Modified);
        ConfigurationManager.RefreshSection("appSettings");
    }

    public void Dispose()
    {
        apps.ForEach(a => a.StopAsync().Wait());
        Db.Dispose();
    }
}
