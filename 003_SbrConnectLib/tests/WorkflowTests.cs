/*
 * Each test builds parameters with Params, adds pay_event, pay_event_payee and sbr_header rows
 * with NewHeader, and runs a workflow. It then reads the header back with fx.Db.Header to check
 * status, receipt, message, payload and response. Running ProcessRequest twice on one header
 * covers a lodge followed by a result query. The first run moves a SEND header to SENTTOGATEWAY
 * with a receipt. The second moves it to SUCCESS with the same receipt and payload. The logs list
 * collects progLogs output, and the tests count its lines to see how many problems were reported.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using ClientServicesConfigLib;
using Dapper;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using SbrConnectLib;
using SbrConnectUtilsLib;
using Xunit;
using static WebApiViewModels.Utils.SbrEnums;

/// <summary>
/// SuperChoiceWorkFlow and AagWorkflow as their caller runs them: parameters filled, FileName and
/// progLogs set, ProcessRequest called, against the stand-in gateways and both payroll databases.
/// </summary>
public class WorkflowTests : IClassFixture<GatewayFixture>
{
    readonly GatewayFixture fx;
    /// <summary>
    /// xUnit creates a new instance per test, so logs only holds lines from the running test;
    /// checks such as Assert.Single(logs) rely on that.
    /// </summary>
    readonly List<string> logs = new List<string>();

    public WorkflowTests(GatewayFixture fx)
    {
        this.fx = fx;
    }

    /// <summary>
    /// Meridian uses the PostgreSQL payroll database name, while WageEasy uses the full SQLite file
    /// name. The common database is the Meridian one on PostgreSQL even for WageEasy runs, which is
    /// where StoredAagToken finds the AAG token.
    /// </summary>
    SuperChoiceParameters Params(SbrGateway gateway, DbTypeEnum dbType, int headerId, SuperChoiceOption option = SuperChoiceOption.StpProcess, string fileName = "") => new SuperChoiceParameters
    {
        Gateway = gateway, Environment = "test", Option = option, SbrHeaderId = headerId, FileName = fileName,
        UserId = GatewayFixture.User, Password = GatewayFixture.Password, ClientId = GatewayFixture.ClientId, ProductId = GatewayFixture.ProductId,
        BmsName = "Payroll", BmsVendor = "Vendor", BmsVersion = "5.1", SoftwareSubscriptionId = "SUB-1",
        id1 = GatewayFixture.Id1, id2 = GatewayFixture.Id2, id3 = GatewayFixture.Id3, id4 = GatewayFixture.Secret,
        DbType = dbType.ToString(),
        DbName = dbType == DbTypeEnum.Meridian ? fx.Db.Meridian.PayrollDatabaseName : fx.Db.WageEasy.WePayrollDbFullName,
        DbServerName = PayrollDatabases.PgServer, DbUserName = PayrollDatabases.PgUser, DbPassword = PayrollDatabases.PgPassword,
        CmnDbServerName = PayrollDatabases.PgServer, CmnDbName = fx.Db.Meridian.CommonDatabaseName, CmnDbUserName = PayrollDatabases.PgUser, CmnDbPassword = PayrollDatabases.PgPassword
    };

    McsExitCodes SuperChoice(SuperChoiceParameters p) => new SuperChoiceWorkFlow(p) { progLogs = logs.Add }.ProcessRequest();

    McsExitCodes Aag(SuperChoiceParameters p) => new AagWorkflow(p) { progLogs = logs.Add }.ProcessRequest();

    /// <summary>
    /// The same SQL, including returning Id, runs on both database types. The header starts in SEND
    /// status and points at a new pay event. With withPayee, the event gets exactly one payee with
    /// payroll id E9, which is where the "1 payee records" messages come from.
    /// </summary>
    int NewHeader(DbTypeEnum t, string serviceType, bool withPayee)
    {
        using var c = fx.Db.Open(t);
        var payEvent = c.QuerySingle<int>("insert into pay_event (BmsId, PayerAbn, PayUpdateDate, RunDateTimeStamp, RpPayerDeclarationDate, IntRegisteredAgentDeclarationDate) values ('BMS-1', '11 111 111 111', @d, @d, @d, @d) returning Id", new { d = new DateTime(2026, 7, 14) });
        if (withPayee)
            c.Execute("insert into pay_event_payee (PayEventId, PayeePayrollID, PeriodStartDate, PeriodEndDate) values (@payEvent, 'E9', @d, @d)", new { payEvent, d = new DateTime(2026, 7, 14) });
        return c.QuerySingle<int>("insert into sbr_header (ServiceType, Status, PayEventId) values (@serviceType, @status, @payEvent) returning Id", new { serviceType, status = (int)SbrHeaderStatus.SEND, payEvent });
    }

    string StoredAagToken()
    {
        using var c = PayrollDatabases.Pg(fx.Db.Meridian.CommonDatabaseName);
        // Returns null when aag_token is empty.
        return c.QueryFirstOrDefault<string>("select Token from aag_token");
    }

    [Fact]
    public void SuperChoiceAuthenticateCredential()
    {
        // Header id 0 is enough for AuthenticateCredential, which only checks the gateway login.
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, DbTypeEnum.Meridian, 0, SuperChoiceOption.AuthenticateCredential)));
        var refused = Params(SbrGateway.SC, DbTypeEnum.WageEasy, 0, SuperChoiceOption.AuthenticateCredential);
        refused.Password = "wrong";
        Assert.Equal(McsExitCodes.UnauthorisedError, SuperChoice(refused));
        // Only the refused run writes a log line; the successful one writes none.
        Assert.Contains("Unauthorized", Assert.Single(logs));
#pragma warning disable SYSLIB0014
        // After two runs, the certificate validation callback must hold exactly one delegate, so
        // each run must not add another handler.
        Assert.Single(ServicePointManager.ServerCertificateValidationCallback.GetInvocationList());
#pragma warning restore SYSLIB0014
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian, "PAYEVNT0003")]
    [InlineData(DbTypeEnum.Meridian, "PAYEVNT0004")]
    [InlineData(DbTypeEnum.WageEasy, "PAYEVNT0003")]
    [InlineData(DbTypeEnum.WageEasy, "PAYEVNT0004")]
    public void SuperChoiceSubmitThenResult(DbTypeEnum t, string serviceType)
    {
        var id = NewHeader(t, serviceType, withPayee: true);
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, t, id)));
        var sent = fx.Db.Header(t, id);
        Assert.Equal((int)SbrHeaderStatus.SENTTOGATEWAY, sent.Status);
        Assert.NotNull(sent.ReceiptId);
        Assert.Equal("1 payee records received by payrollReporting", sent.Message);
        // The stored XML payload has a child named after the service type, for example PAYEVNT0004
        // for a PAYEVNT0004 header.
        Assert.Equal(serviceType, XElement.Parse(sent.Payload).Element(serviceType).Name.LocalName);
        Assert.Equal("PAYEVNT RECEIVED 1 payee records received by payrollReporting", sent.StpResponse);

        // The same header id again: now in SENTTOGATEWAY, so this run asks for the result instead
        // of lodging.
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, t, id)));
        var result = fx.Db.Header(t, id);
        // The three values are compared at once as a tuple: status becomes SUCCESS, while receipt
        // and payload stay as lodged.
        Assert.Equal(((int)SbrHeaderStatus.SUCCESS, sent.ReceiptId, sent.Payload), (result.Status, result.ReceiptId, result.Payload));
        Assert.Equal("PAYEVNT SUCCESSFUL 1 payee records lodged with the ATO", result.StpResponse);
    }

    [Fact]
    public void SuperChoiceSubmitUpdate_LeavesTheTotalsOut()
    {
        // A pre-seeded update header with two payees. The message then says
        // payrollReportingUpdate, and the payer's IncomeTaxAndRemuneration totals are absent from
        // the payload.
        var id = fx.Db.MeridianRows.Header0004U;
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, DbTypeEnum.Meridian, id)));
        var header = fx.Db.Header(DbTypeEnum.Meridian, id);
        Assert.Equal("2 payee records received by payrollReportingUpdate", header.Message);
        Assert.Null(XElement.Parse(header.Payload).Element("PAYEVNT0004").Element("Rp").Element("Payroll").Element("IncomeTaxAndRemuneration"));

        // Trailing spaces in the service type still make it an update, as the Update wording of
        // the message shows.
        var padded = NewHeader(DbTypeEnum.WageEasy, "PAYEVNT0003U  ", withPayee: true);
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, DbTypeEnum.WageEasy, padded)));
        Assert.Equal("1 payee records received by payrollReportingUpdate", fx.Db.Header(DbTypeEnum.WageEasy, padded).Message);
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian, "PAYEVNT EXPORTED")]
    [InlineData(DbTypeEnum.WageEasy, null)]
    public void ExportXMLReport_WritesThePayloadAndMarksTheHeader(DbTypeEnum t, string payEventMessage)
    {
        // A file name in the parameters turns StpProcess into an export, so nothing is sent to the
        // gateway.
        var id = NewHeader(t, "PAYEVNT0003", withPayee: true);
        var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xml");
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, t, id, fileName: file)));
        Assert.Equal("E9", XElement.Parse(File.ReadAllText(file)).Element("PAYEVNTEMP0003").Element("Payee").Element("Identifiers").Element("EmploymentPayrollNumberId").Value);
        var header = fx.Db.Header(t, id);
        // The header stores the written XML as its payload. Meridian also sets StpResponse to
        // "PAYEVNT EXPORTED", while WageEasy leaves it null.
        Assert.Equal(((int)SbrHeaderStatus.EXPORTED, File.ReadAllText(file), payEventMessage), (header.Status, header.Payload, header.StpResponse));
        File.Delete(file);

        var unwritten = NewHeader(t, "PAYEVNT0003", withPayee: true);
        // The temp file was deleted above, so this path sits under a directory that does not
        // exist. The write fails, giving ExportXMLReportError and a header in ERROR.
        Assert.Equal(McsExitCodes.ExportXMLReportError, SuperChoice(Params(SbrGateway.SC, t, unwritten, fileName: Path.Combine(file, "missing.xml"))));
        var failed = fx.Db.Header(t, unwritten);
        Assert.Equal(((int)SbrHeaderStatus.ERROR, null), (failed.Status, failed.StpResponse));
    }

    [Fact]
    public void GatewayErrors_BadRequestStored_OtherFailuresUnknown_UnknownHeaderInvalid()
    {
        // Without a payee no PAYEVNTEMP record can be built. The run still exits Success, but that
        // header ends in ERROR with the reason as its message.
        var unreadable = NewHeader(DbTypeEnum.WageEasy, "PAYEVNT0003", withPayee: false);
        Assert.Equal(McsExitCodes.Success, SuperChoice(Params(SbrGateway.SC, DbTypeEnum.WageEasy, unreadable)));
        var header = fx.Db.Header(DbTypeEnum.WageEasy, unreadable);
        Assert.Equal((int)SbrHeaderStatus.ERROR, header.Status);
        Assert.Equal("The payload could not be read: no PAYEVNTEMP record", header.Message);

        // A pre-seeded header already marked as sent, whose receipt the gateway answers with Not
        // Found. That gives UnknownError, an ERROR header and exactly one log line.
        var unknownMessage = fx.Db.MeridianRows.HeaderSent0003;
        Assert.Equal(McsExitCodes.UnknownError, SuperChoice(Params(SbrGateway.SC, DbTypeEnum.Meridian, unknownMessage)));
        var notFound = fx.Db.Header(DbTypeEnum.Meridian, unknownMessage);
        Assert.Equal(((int)SbrHeaderStatus.ERROR, "Not Found"), (notFound.Status, notFound.Message));
        Assert.Single(logs);

        // No header 99999 exists, so both workflows stop with InvalidParamsError.
        Assert.Equal(McsExitCodes.InvalidParamsError, SuperChoice(Params(SbrGateway.SC, DbTypeEnum.Meridian, 99999)));
        Assert.Equal(McsExitCodes.InvalidParamsError, Aag(Params(SbrGateway.AAG, DbTypeEnum.WageEasy, 99999)));
    }

    [Fact]
    public void AagTokenFirstTimeStoredEncrypted_Reused_Refreshed_Refused()
    {
        // An empty token table makes the next run ask for a first-time token.
        using (var c = PayrollDatabases.Pg(fx.Db.Meridian.CommonDatabaseName))
            c.Execute("delete from aag_token");
        Assert.Equal(McsExitCodes.Success, Aag(Params(SbrGateway.AAG, DbTypeEnum.Meridian, 0, SuperChoiceOption.AuthenticateCredential)));
        var first = StoredAagToken();
        Assert.False(string.IsNullOrEmpty(first));
        // AagCrypt stores Base64 of IV plus cipher text, which has no dots. The check makes sure
        // the token is not kept in the clear.
        Assert.DoesNotContain("eyJ", first);
        Assert.DoesNotContain(".", first);

        // A second run reuses the stored token and leaves the row unchanged.
        Assert.Equal(McsExitCodes.Success, Aag(Params(SbrGateway.AAG, DbTypeEnum.Meridian, 0, SuperChoiceOption.AuthenticateCredential)));
        Assert.Equal(first, StoredAagToken());

        // A second gateway with TokenMinutes=10 issues tokens that the next run replaces, so the
        // stored value must change.
        GatewayFixture.SetUri("aag.testUri", fx.Start("--Aag:TokenMinutes=10") + "aag/");
        try
        {
            using (var c = PayrollDatabases.Pg(fx.Db.Meridian.CommonDatabaseName))
                c.Execute("delete from aag_token");
            Assert.Equal(McsExitCodes.Success, Aag(Params(SbrGateway.AAG, DbTypeEnum.Meridian, 0, SuperChoiceOption.AuthenticateCredential)));
            var shortLived = StoredAagToken();
            Assert.Equal(McsExitCodes.Success, Aag(Params(SbrGateway.AAG, DbTypeEnum.Meridian, 0, SuperChoiceOption.AuthenticateCredential)));
            Assert.NotEqual(shortLived, StoredAagToken());
        }
        finally
        {
            // Restores the main gateway even if an assertion fails, so later tests do not reach
            // the second server.
            GatewayFixture.SetUri("aag.testUri", fx.Url + "aag/");
        }
        // The stored token now comes from the second server. The main gateway refuses to refresh
        // it, which gives UnauthorisedError and one log line.
        Assert.Equal(McsExitCodes.UnauthorisedError, Aag(Params(SbrGateway.AAG, DbTypeEnum.Meridian, 0, SuperChoiceOption.AuthenticateCredential)));
        Assert.Contains("The token to refresh is not valid", Assert.Single(logs));

        var refused = Params(SbrGateway.AAG, DbTypeEnum.WageEasy, 0, SuperChoiceOption.AuthenticateCredential);
        // A wrong secret id makes the token request fail.
        refused.id4 = "wrong";
        Assert.Equal(McsExitCodes.UnauthorisedError, Aag(refused));
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian, "PAYEVNT0003")]
    [InlineData(DbTypeEnum.Meridian, "PAYEVNT0004U")]
    [InlineData(DbTypeEnum.WageEasy, "PAYEVNT0003U")]
    [InlineData(DbTypeEnum.WageEasy, "PAYEVNT0004")]
    [InlineData(DbTypeEnum.Meridian, "PAYEVNT0004U  ")]
    public void AagLodgeThenResult(DbTypeEnum t, string serviceType)
    {
        // Lodging through AAG stores a GUID receipt and "Submission Initiated". The JSON payload
        // carries the trimmed service type. Its totals are null exactly when the trimmed type ends
        // in U, for example "PAYEVNT0004U  " becomes "PAYEVNT0004U", an update.
        var id = NewHeader(t, serviceType, withPayee: true);
        Assert.Equal(McsExitCodes.Success, Aag(Params(SbrGateway.AAG, t, id)));
        var lodged = fx.Db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.SENTTOGATEWAY, "Submission Initiated"), (lodged.Status, lodged.Message));
        Assert.True(Guid.TryParse(lodged.ReceiptId, out _));
        Assert.Contains("\"ServiceType\":\"" + serviceType.TrimEnd() + "\"", lodged.Payload);
        Assert.Equal(serviceType.TrimEnd().EndsWith("U"), lodged.Payload.Contains("\"IncomeTaxAndRemuneration\":null"));

        Assert.Equal(McsExitCodes.Success, Aag(Params(SbrGateway.AAG, t, id)));
        var result = fx.Db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.SUCCESS, lodged.ReceiptId, lodged.Payload), (result.Status, result.ReceiptId, result.Payload));
        Assert.Equal("PAYEVNT Success 1 payee records lodged with the ATO", result.StpResponse);
        // A clean lodge and result query log nothing.
        Assert.Empty(logs);
    }

    [Fact]
    public void AagLodge_AnUnknownReplyIsAnError()
    {
        // A bare server whose batch-lodge answer matches neither the success nor the error shape.
        // DoLodge must report it as an unsuccessful ErrorResponse with "Unknown payload returned".
        // .Result blocks until the call ends, before the server stops.
        var gateway = WebApplication.Create(new[] { "--urls", "http://127.0.0.1:0" });
        gateway.MapPost("/batch-lodge", () => Results.Json(new { result = "Queued" }));
        gateway.StartAsync().Wait();
        var lodge = new AagConnect(gateway.Urls.First() + "/").DoLodge("{}", "token").Result;
        gateway.StopAsync().Wait();
        Assert.Equal((false, AagEnums.AagPayloadStatus.ErrorResponse, "Unknown payload returned"), (lodge.SuccessfulInteraction, lodge.Status, lodge.ErrorMessage));
    }
}
