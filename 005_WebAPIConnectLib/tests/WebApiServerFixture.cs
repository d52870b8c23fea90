using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using WebAPIConnectLib;

// Runs the stand-in server on 127.0.0.1 and a free port; Connect() gives a client of its web API that logs errors.
public sealed class WebApiServerFixture : IDisposable
{
    public const string User = "payroll", Password = "secret", ApiKey = "key-1";
    readonly WebApplication app;
    public string Url { get; }

    public WebApiServerFixture()
    {
        app = StandInServer.Create(new[] { "--urls", "http://127.0.0.1:0", "--WebApi:User=" + User, "--WebApi:Password=" + Password, "--WebApi:ApiKey=" + ApiKey });
        app.StartAsync().Wait();
        Url = app.Urls.First() + "/webapi/";
    }

    public WebApiConnect Connect(List<string> errors, string password = Password)
    {
        var connect = new WebApiConnect(User, password, ApiKey, Url);
        connect.OnLogError += errors.Add;
        return connect;
    }

    public void Dispose() => app.StopAsync().Wait();
}
