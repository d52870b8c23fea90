/*
 * Runs each payroll controller against both seeded databases, Meridian and WageEasy, through one
 * shared PayrollDatabases fixture, and every Theory runs once per DbTypeEnum value. The small
 * factory methods build the controller for that database and return it as the shared mapper or
 * PayrollDb base type, so one test body covers both. The read tests parse the XML or JSON a
 * controller builds from the seeded header ids in db.Rows(t) and check chosen elements. The save
 * tests call the write methods in sequence and read the row back with db.Header after each call.
 * The token test uses only the Meridian connection and its common database.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using ClientServicesConfigLib;
using Dapper;
using MeridianConnectLib.Controllers;
using MeridianConnectLib.Managers;
using MeridianConnectLib.Mappers;
using Newtonsoft.Json.Linq;
using SbrConnectUtilsLib;
using WageEasyConnectLib.Controllers;
using WebApiViewModels.SuperChoice;
using Xunit;
using static WebApiViewModels.Utils.SbrEnums;

/// <summary>
/// xUnit builds one PayrollDatabases for the whole class and hands it to every test, so rows
/// changed by the save tests stay changed for the other tests, and xUnit sets no order among them.
/// </summary>
public class PayrollDbTests : IClassFixture<PayrollDatabases>
{
    readonly PayrollDatabases db;

    public PayrollDbTests(PayrollDatabases db)
    {
        this.db = db;
    }

    /// <summary>
    /// DbTypeEnum.Meridian gets SbrController on db.Meridian, and any other enum value falls to
    /// WeSbrController on db.WageEasy; the four factories below split the same way. Each call
    /// builds a new controller, so the two calls in SbrHeader_IsReadBack use two instances.
    /// </summary>
    PayrollDb Sbr(DbTypeEnum t) => t == DbTypeEnum.Meridian ? new SbrController(db.Meridian) : new WeSbrController(db.WageEasy);
    SuperChoiceMapper0003 SuperChoice0003(DbTypeEnum t) => t == DbTypeEnum.Meridian ? new SuperChoiceController(db.Meridian) : new WeSuperChoiceController(db.WageEasy);
    SuperChoiceMapper0004 SuperChoice0004(DbTypeEnum t) => t == DbTypeEnum.Meridian ? new SuperChoiceController0004(db.Meridian) : new WeSuperChoiceController0004(db.WageEasy);
    AagMapper0003 Aag0003(DbTypeEnum t) => t == DbTypeEnum.Meridian ? new AagController0003(db.Meridian) : new WeAagController0003(db.WageEasy);
    AagMapper0004 Aag0004(DbTypeEnum t) => t == DbTypeEnum.Meridian ? new AagController0004(db.Meridian) : new WeAagController0004(db.WageEasy);

    [Theory]
    [InlineData(DbTypeEnum.Meridian)]
    [InlineData(DbTypeEnum.WageEasy)]
    public void SbrHeader_IsReadBack(DbTypeEnum t)
    {
        var header = Sbr(t).GetSbrHeaderById(db.Rows(t).HeaderSent0003);
        // The seeded 0003 header that was sent to the gateway comes back with its service type,
        // its status as the int of SbrHeaderStatus, and its receipt id.
        Assert.Equal(("PAYEVNT0003", (int)SbrHeaderStatus.SENTTOGATEWAY, "MSG-0003"), (header.ServiceType, header.Status, header.ReceiptId));
        // An id with no row, such as -1, yields null rather than an exception.
        Assert.Null(Sbr(t).GetSbrHeaderById(-1));
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian)]
    [InlineData(DbTypeEnum.WageEasy)]
    public void PayEvnt0003_SuperChoicePayloadCarriesThePayerAndEveryPayee(DbTypeEnum t)
    {
        // The original 0003 header is read with false, and the U header further down is read with
        // true; the two payloads are then compared on their totals block.
        var xml = XElement.Parse(SuperChoice0003(t).GetPayEvnt003BySbrHeaderId(db.Rows(t).Header0003, false));

        Assert.Equal("payrollReportingRequest", xml.Name.LocalName);
        var rp = xml.Element("PAYEVNT0003").Element("Rp");
        Assert.Equal("12345678901", rp.Element("AustralianBusinessNumberId").Value);
        // The count is 2, matching the two payees E1 and E2 checked below.
        Assert.Equal("2", rp.Element("Payroll").Element("InteractionRecordCt").Value);
        Assert.Equal("300.00", rp.Element("Payroll").Element("IncomeTaxAndRemuneration").Element("PayAsYouGoWithholdingTaxWithheldA").Value);
        // Each payee comes in its own PAYEVNTEMP0003 element beside PAYEVNT0003 under the one
        // root, in the order E1, E2.
        var payees = xml.Elements("PAYEVNTEMP0003").Select(e => e.Element("Payee")).ToList();
        Assert.Equal(new[] { "E1", "E2" }, payees.Select(p => p.Element("Identifiers").Element("EmploymentPayrollNumberId").Value));
        var first = payees[0].Element("RemunerationIncomeTaxPayAsYouGoWithholding");
        Assert.Equal("1000.46", first.Element("IndividualNonBusiness").Element("GrossA").Value);
        // A list appears as a Collection wrapper that holds one element per item, named after the
        // item class.
        Assert.Equal("100.00", first.Element("EmploymentTerminationPaymentCollection").Element("EmploymentTerminationPayment").Element("SuperannuationEmploymentTerminationTaxableComponentTotalA").Value);
        Assert.Equal("20.00", first.Element("AllowanceCollection").Element("Allowance").Element("IndividualNonBusinessEmploymentAllowancesA").Value);
        Assert.Equal("7.78", first.Element("DeductionCollection").Element("Deduction").Element("A").Value);
        // The second payee has no tax file number, and its element is left out rather than written
        // empty.
        Assert.Null(payees[1].Element("Identifiers").Element("TaxFileNumberId"));

        // For the U header the Payroll block lacks IncomeTaxAndRemuneration entirely.
        var update = XElement.Parse(SuperChoice0003(t).GetPayEvnt003BySbrHeaderId(db.Rows(t).Header0003U, true));
        Assert.Null(update.Element("PAYEVNT0003").Element("Rp").Element("Payroll").Element("IncomeTaxAndRemuneration"));
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian)]
    [InlineData(DbTypeEnum.WageEasy)]
    public void PayEvnt0004_SuperChoicePayloadCarriesIncomeStreamsAndTheirLists(DbTypeEnum t)
    {
        // Unlike 0003, the 0004 payee carries a PayrollPeriod, and its collections hold the pay
        // detail.
        var xml = XElement.Parse(SuperChoice0004(t).GetPayEvnt0004BySbrHeaderId(db.Rows(t).Header0004, false));

        Assert.Equal("1500.00", xml.Element("PAYEVNT0004").Element("Rp").Element("Payroll").Element("IncomeTaxAndRemuneration").Element("TotalGrossPaymentsWithholdingA").Value);
        var periods = xml.Elements("PAYEVNTEMP0004").Select(e => e.Element("Payee").Element("PayrollPeriod")).ToList();
        Assert.Equal(2, periods.Count);
        // saw is the first payee's first Remuneration. Its own lists (paid leave, allowances,
        // salary sacrifice, lump sums and termination payments) hang below it, while deductions,
        // super and fringe benefits sit on the period.
        var saw = periods[0].Element("RemunerationCollection").Element("Remuneration");
        Assert.Equal("1800.56", saw.Element("GrossA").Value);
        Assert.Equal("200.12", saw.Element("PaidLeaveCollection").Element("PaidLeave").Element("PaymentA").Value);
        Assert.Equal("CD", saw.Element("AllowanceCollection").Element("Allowance").Element("TypeC").Value);
        Assert.Equal("S", saw.Element("SalarySacrificeCollection").Element("SalarySacrifice").Element("TypeC").Value);
        Assert.Equal("2026", saw.Element("LumpSumCollection").Element("LumpSum").Element("FinancialY").Value);
        Assert.Equal("O", saw.Element("EmploymentTerminationPaymentCollection").Element("EmploymentTerminationPayment").Element("IncomeTaxPayAsYouGoWithholdingTypeC").Value);
        Assert.Equal("W", periods[0].Element("DeductionCollection").Element("Deduction").Element("RemunerationTypeC").Value);
        Assert.Equal("L", periods[0].Element("SuperannuationContributionCollection").Element("SuperannuationContribution").Element("EntitlementTypeC").Value);
        Assert.Equal("T", periods[0].Element("IncomeFringeBenefitsReportableCollection").Element("IncomeFringeBenefitsReportable").Element("FringeBenefitsReportableExemptionC").Value);
        // The second payee's first Remuneration carries the country code gb, in lower case as the
        // test expects.
        Assert.Equal("gb", periods[1].Element("RemunerationCollection").Element("Remuneration").Element("AddressDetailsCountryC").Value);

        var update = XElement.Parse(SuperChoice0004(t).GetPayEvnt0004BySbrHeaderId(db.Rows(t).Header0004U, true));
        Assert.Null(update.Element("PAYEVNT0004").Element("Rp").Element("Payroll").Element("IncomeTaxAndRemuneration"));
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian)]
    [InlineData(DbTypeEnum.WageEasy)]
    public void AagPayloads_AreJsonWithTheSoftwareAndEveryPayee(DbTypeEnum t)
    {
        // The Aag 0003 mapper takes the U header with true plus five software strings, and the
        // JSON returns those strings unchanged as top-level properties.
        var json0003 = JObject.Parse(Aag0003(t).GetPayEvnt0003BySbrHeaderId(db.Rows(t).Header0003U, true, "Payroll", "5.1", "Vendor", "P-1", "SUB-1"));
        Assert.Equal("PAYEVNT0003U", (string)json0003["ServiceType"]);
        Assert.Equal(("Payroll", "5.1", "Vendor", "P-1", "SUB-1"), ((string)json0003["BmsName"], (string)json0003["BmsVersion"], (string)json0003["BmsVendor"], (string)json0003["ProductId"], (string)json0003["SoftwareSubscriptionId"]));
        // In JSON the totals block of the U header is present as an explicit null, where the XML
        // form leaves it out.
        Assert.Equal(JTokenType.Null, json0003["PayEvnt"]["Rp"]["Payroll"]["IncomeTaxAndRemuneration"].Type);
        Assert.Equal(new[] { "E1", "E2" }, json0003["PayEvntEmps"].Select(p => (string)p["Payee"]["Identifiers"]["EmploymentPayrollNumberId"]));

        var json0004 = JObject.Parse(Aag0004(t).GetPayEvnt0004BySbrHeaderId(db.Rows(t).Header0004, false, "Payroll", "5.1", "Vendor", "P-1", "SUB-1"));
        // The 0004 header holds payees E3 and E4, unlike the E1 and E2 of the 0003 headers.
        Assert.Equal(new[] { "E3", "E4" }, json0004["PayEvntEmps"].Select(p => (string)p["Payee"]["Identifiers"]["EmploymentPayrollNumberId"]));
        // This is the same 1800.56 gross as in the XML test, read here as a JSON number.
        Assert.Equal(1800.56M, (decimal)json0004["PayEvntEmps"][0]["Payee"]["PayrollPeriod"]["RemunerationCollection"][0]["GrossA"]);
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian)]
    [InlineData(DbTypeEnum.WageEasy)]
    public void SuperChoiceSaves_ChangeTheHeaderAndThePayEvent(DbTypeEnum t)
    {
        var id = db.Rows(t).Header0003;
        var store = SuperChoice0003(t);
        // RECEIVED maps to SENTTOGATEWAY. messageId lands in ReceiptId and statusDescription in
        // Message, and the whole response is stored as XML in Response.
        store.SaveResponseToSbrHeader(id, new payrollReportingResponse { messageId = "M-9", messageStatus = messageStatus.RECEIVED, statusDescription = "Accepted" }, "<payload/>");
        var row = db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.SENTTOGATEWAY, "M-9", "<payload/>", "Accepted"), (row.Status, row.ReceiptId, row.Payload, row.Message));
        Assert.Contains("<messageStatus>RECEIVED</messageStatus>", row.Response);

        // A later SUCCESSFUL save with no messageId and an empty payload moves the status to
        // SUCCESS but keeps the earlier receipt id and payload.
        store.SaveResponseToSbrHeader(id, new payrollReportingResponse { messageStatus = messageStatus.SUCCESSFUL }, "");
        row = db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.SUCCESS, "M-9", "<payload/>"), (row.Status, row.ReceiptId, row.Payload));

        // The pay event's StpResponse is built from PAYEVNT, the status and the description,
        // joined by spaces.
        store.SaveResponseToPayEvent(id, new payrollReportingResponse { messageStatus = messageStatus.SUCCESSFUL, statusDescription = "Lodged" });
        Assert.Equal("PAYEVNT SUCCESSFUL Lodged", db.Header(t, id).StpResponse);
        // The export message replaces StpResponse exactly as given.
        store.SavePayEvntExportMsgToPayEvent(id, "PAYEVNT EXPORTED");
        Assert.Equal("PAYEVNT EXPORTED", db.Header(t, id).StpResponse);

        // An exception save sets ERROR and, unlike the empty payload above, replaces Payload with
        // the new one.
        store.SaveExceptionToSbrHeader(id, "Bad Request", "details", "<other/>");
        row = db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.ERROR, "Bad Request", "details", "<other/>"), (row.Status, row.Message, row.DetailedMessage, row.Payload));
    }

    [Theory]
    [InlineData(DbTypeEnum.Meridian)]
    [InlineData(DbTypeEnum.WageEasy)]
    public void AagSaves_ChangeTheHeaderAndThePayEvent(DbTypeEnum t)
    {
        var id = db.Rows(t).Header0004U;
        var store = Aag0004(t);
        // AwaitingResponse maps to SENTTOGATEWAY. The last argument becomes ReceiptId, and the
        // JSON request and response are stored.
        store.SaveResponseToSbrHeader(id, AagEnums.AagPayloadStatus.AwaitingResponse, "Submission Initiated", "Submission Initiated", "{\"a\":1}", "{\"result\":\"Success\"}", "REQ-1");
        var row = db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.SENTTOGATEWAY, "REQ-1", "{\"a\":1}", "{\"result\":\"Success\"}"), (row.Status, row.ReceiptId, row.Payload, row.Response));

        // Failed maps to FAILED. The null payload and the null request id keep the values from the
        // first save, and the message becomes Rejected.
        store.SaveResponseToSbrHeader(id, AagEnums.AagPayloadStatus.Failed, "Rejected", "Rejected", null, "{}", null);
        row = db.Header(t, id);
        Assert.Equal(((int)SbrHeaderStatus.FAILED, "REQ-1", "{\"a\":1}", "Rejected"), (row.Status, row.ReceiptId, row.Payload, row.Message));

        // A 0003 Aag store writes the pay event of the 0004 U header, in the same layout as the
        // SuperChoice path: PAYEVNT, then status, then message.
        Aag0003(t).SaveResponseToPayEvent(id, new BatchLodgeQueryResult(new BatchLodgeQueryResponse { Status = "Failed", Message = "CMN.ATO.GEN.001" }));
        Assert.Equal("PAYEVNT Failed CMN.ATO.GEN.001", db.Header(t, id).StpResponse);
    }

    /// <summary>
    /// Runs once, on the Meridian side only, and needs the token table to be empty at start.
    /// </summary>
    [Fact]
    public void AagToken_IsStoredInTheCommonDatabaseAndReadBack()
    {
        using (var manager = new AagDbManager(db.Meridian))
        {
            // With no token stored, the getter returns an empty string, not null.
            Assert.Equal("", manager.GetAagToken());
            manager.SetAagToken("first");
            // The second set replaces the first rather than adding a row, as the count below
            // shows.
            manager.SetAagToken("second");
        }
        // A fresh manager, created after the first is disposed, still reads the last value, so the
        // token is persisted and not held in the manager.
        using (var manager = new AagDbManager(db.Meridian))
            Assert.Equal("second", manager.GetAagToken());
        // The token lives in the database named by CommonDatabaseName, which Pg opens directly for
        // a raw Dapper count.
        using var common = PayrollDatabases.Pg(db.Meridian.CommonDatabaseName);
        Assert.Equal(1, common.QuerySingle<int>("select count(*) from aag_token"));
    }
}
