/*
 * A test fixture that creates throwaway databases under a random suffix, so each instance works on
 * its own copies. It builds from them the two contexts the library uses and drops or deletes them
 * in Dispose. Seed writes the same rows into PostgreSQL and SQLite through one generic Insert and
 * returns the header ids as Seeded, so tests can address each case. Open and Header read back what
 * the library's saves wrote. They use unpooled connections, so nothing stays attached when the
 * databases are dropped.
 */
using System;
using System.Data.Common;
using System.IO;
using System.Linq;
using ClientServicesConfigLib;
using Dapper;
using MeridianConnectLib;
using Microsoft.Data.Sqlite;
using Npgsql;
using WageEasyConnectLib;
using static WebApiViewModels.Utils.SbrEnums;

/// <summary>
/// A fresh Meridian payroll and common database on the local PostgreSQL (role payroll/payroll, which
/// check.sh creates) and a fresh WageEasy SQLite file, each loaded with its schema and seeded with a
/// PAYEVNT0003 and a PAYEVNT0004 pay event of two payees and their headers.
/// </summary>
public sealed class PayrollDatabases : IDisposable
{
    public const string PgServer = "127.0.0.1", PgUser = "payroll", PgPassword = "payroll";
    /// <summary>
    /// The "N" format gives 32 lowercase hex digits without hyphens, and the first 12 fit in an
    /// unquoted database name.
    /// </summary>
    readonly string suffix = Guid.NewGuid().ToString("N")[..12];
    public MeridianDbContext Meridian { get; }
    public WageEasyDbContext WageEasy { get; }
    public Seeded MeridianRows { get; }
    public Seeded WageEasyRows { get; }

    /// <summary>
    /// The U ids carry the update service types. The Sent ids already carry a receipt and a
    /// non-SEND status.
    /// </summary>
    public record Seeded(int Header0003, int Header0003U, int Header0004, int Header0004U, int HeaderSent0003, int HeaderSent0004);

    public PayrollDatabases()
    {
        // Databases are created from the postgres maintenance database, since neither new database
        // exists yet.
        using (var admin = Pg("postgres"))
            {
            admin.Execute($"create database payroll_{suffix}");
            admin.Execute($"create database common_{suffix}");
        }
        Meridian = new MeridianDbContext
        {
            PayrollServerName = PgServer, PayrollDatabaseName = "payroll_" + suffix, PayrollUserName = PgUser, PayrollPassword = PgPassword,
            CommonServerName = PgServer, CommonDatabaseName = "common_" + suffix, CommonUserName = PgUser, CommonPassword = PgPassword
        };
        var schema = Path.Combine(AppContext.BaseDirectory, "Schema");
        // The common and payroll databases are both loaded from the same meridian.sql script.
        using (var common = Pg("common_" + suffix))
            common.Execute(File.ReadAllText(Path.Combine(schema, "meridian.sql")));
        using (var payroll = Pg("payroll_" + suffix))
        {
            payroll.Execute(File.ReadAllText(Path.Combine(schema, "meridian.sql")));
            MeridianRows = Seed(payroll);
        }

        WageEasy = new WageEasyDbContext { WePayrollDbFullName = Path.Combine(Path.GetTempPath(), $"wageeasy_{suffix}.db") };
        // The default mode creates the file, which WageEasyDbContext.Open's ReadWrite mode would
        // refuse to do.
        using (var file = new SqliteConnection("Data Source=" + WageEasy.WePayrollDbFullName))
        {
            file.Open();
            file.Execute(File.ReadAllText(Path.Combine(schema, "wageeasy.sql")));
            WageEasyRows = Seed(file);
        }
    }

    public static DbConnection Pg(string database)
    {
        // Pooling=false closes the server session on dispose, so these connections do not hold the
        // databases open when they are dropped.
        var connection = new NpgsqlConnection($"Host={PgServer};Database={database};Username={PgUser};Password={PgPassword};Pooling=false");
        connection.Open();
        return connection;
    }

    public DbConnection Open(DbTypeEnum dbType)
    {
        // Only Meridian maps to PostgreSQL; any other value opens the SQLite file.
        if (dbType == DbTypeEnum.Meridian)
            return Pg(Meridian.PayrollDatabaseName);
        var connection = new SqliteConnection("Data Source=" + WageEasy.WePayrollDbFullName + ";Pooling=false");
        connection.Open();
        return connection;
    }

    /// <summary>
    /// Dapper fills these properties by column name; columns with no matching property are ignored.
    /// </summary>
    public class HeaderState
    {
        public int Status { get; set; }
        public string ReceiptId { get; set; }
        public string Payload { get; set; }
        public string Response { get; set; }
        public string Message { get; set; }
        public string DetailedMessage { get; set; }
        public string StpResponse { get; set; }
    }

    /// <summary>
    /// What the saves wrote: the header's columns and its pay event's STP response.
    /// </summary>
    public HeaderState Header(DbTypeEnum dbType, int id)
    {
        using var c = Open(dbType);
        // The inner join means a header without a pay event returns no row, and QuerySingle then
        // throws.
        return c.QuerySingle<HeaderState>("select h.*, e.StpResponse from sbr_header h join pay_event e on e.Id = h.PayEventId where h.Id = @id", new { id });
    }

    public Seeded Rows(DbTypeEnum dbType) => dbType == DbTypeEnum.Meridian ? MeridianRows : WageEasyRows;

    static int Insert(DbConnection c, string table, object row)
    {
        // Column and parameter lists come from the same list, so they stay paired. new { PayeeId =
        // a, AllowanceType = "CD", PayeeAllowanceAmount = 20.004M } becomes "insert into
        // payee_allowance (PayeeId, AllowanceType, PayeeAllowanceAmount) values (@PayeeId,
        // @AllowanceType, @PayeeAllowanceAmount) returning Id".
        var columns = row.GetType().GetProperties().Select(p => p.Name).ToList();
        return c.QuerySingle<int>($"insert into {table} ({string.Join(", ", columns)}) values ({string.Join(", ", columns.Select(n => "@" + n))}) returning Id", row);
    }

    /// <summary>
    /// A null receiptId is inserted as NULL.
    /// </summary>
    static int Header(DbConnection c, string serviceType, SbrHeaderStatus status, int payEvent, string receiptId = null) =>
        Insert(c, "sbr_header", new { ServiceType = serviceType, Status = (int)status, PayEventId = payEvent, ReceiptId = receiptId });

    /// <summary>
    /// PayrollDb's pay event query reads PayerTotalGrossPayments back as
    /// PayerTotalGrossPaymentsAmount.
    /// </summary>
    static int PayEvent(DbConnection c, string submission) => Insert(c, "pay_event", new
    {
        BmsId = "BMS-1", PayerAbn = "12 345 678 901", PayerWpn = "", PayerBranchCode = "1", PayerOrganisationName = "Acme Pty Ltd",
        PayerPostcode = "2000", PayerCountryCode = "au", PayUpdateDate = new DateTime(2026, 7, 14), RunDateTimeStamp = new DateTime(2026, 7, 14, 9, 0, 0),
        SubmissionId = submission, FullFileReplacementIndicator = false, PayerTotalPaygwAmount = 300.005M, PayerTotalATOGrossPayments = 1500.004M,
        PayerTotalGrossPayments = 1500.004M, RpPayerDeclarerIdentifier = "Jane Payer", RpPayerDeclarationDate = new DateTime(2026, 7, 14),
        RpPayerDeclarationAcceptanceIndicator = true
    });

    /// <summary>
    /// The first name repeats the payroll id, which makes payees easy to tell apart in the output.
    /// </summary>
    static int Payee(DbConnection c, int payEvent, string payrollId, string tfn, decimal gross) => Insert(c, "pay_event_payee", new
    {
        PayEventId = payEvent, PayeeTFN = tfn, PayeePayrollID = payrollId, PayeeFamilyName = "Citizen", PayeeFirstName = payrollId,
        PayeeDayofBirth = 5, PayeeMonthofBirth = 6, PayeeYearofBirth = 1980, PayeeAddressLine1 = "1 George St", PayeeSuburbOrTown = "Sydney",
        PayeeStateOrTerritory = "NSW", PayeePostcode = "2000", PayeeCountryCode = "au", PayeeCommencementDate = new DateTime(2020, 1, 1),
        PeriodStartDate = new DateTime(2026, 7, 1), PeriodEndDate = new DateTime(2026, 7, 14), FinalEventIndicator = false,
        InbPayeeGrossPayments = gross, InbPayeeTotalInbPaygwAmount = 150.004M, OteAmount = gross, SuperGuaranteeAmount = 115.5M,
        EmploymentBasisCode = "F", TaxTreatmentCode = "RTXXXX"
    });

    /// <summary>
    /// E1's ETP, allowance and deduction are keyed by PayeeId only, so only a 0003 read finds them.
    /// E2 has no child rows and an empty TFN.
    /// </summary>
    static Seeded Seed(DbConnection c)
    {
        var pe3 = PayEvent(c, "S-0003");
        var a = Payee(c, pe3, "E1", "123 456 782", 1000.456M);
        Insert(c, "payee_etp", new { PayeeId = a, EtpCode = "R", PayeeEtpPaymentDate = new DateTime(2026, 7, 10), PayeeTerminationPaymentTaxableComponent = 99.999M });
        Insert(c, "payee_allowance", new { PayeeId = a, AllowanceType = "CD", PayeeAllowanceAmount = 20.004M });
        Insert(c, "payee_deduction", new { PayeeId = a, DeductionType = "F", PayeeDeductionAmount = 7.777M });
        Payee(c, pe3, "E2", "", 500M);

        var pe4 = PayEvent(c, "S-0004");
        var b = Payee(c, pe4, "E3", "987 654 321", 2000M);
        var stream = Insert(c, "payee_income_stream", new { PayeeId = b, IncomeStreamTypeCode = "SAW", GrossAmount = 1800.555M, PaygwAmount = 400M });
        Insert(c, "stream_paid_leave", new { IncomeStreamId = stream, PaidLeaveTypeCode = "O", PaidLeavePaymentAmount = 200.125M });
        // The IncomeStreamId set here lets the 0004 stream read find this allowance.
        Insert(c, "payee_allowance", new { PayeeId = b, IncomeStreamId = stream, AllowanceType = "CD", OtherAllowanceType = "", PayeeAllowanceAmount = 30M });
        Insert(c, "stream_salary_sacrifice", new { IncomeStreamId = stream, SalarySacrificeTypeCode = "S", SalarySacrificeAmount = 50M });
        Insert(c, "stream_lump_sum", new { IncomeStreamId = stream, LumpSumTypeCode = "W", LumpSumFY = 2026, LumpSumPaymentAmount = 10M });
        Insert(c, "payee_etp", new { PayeeId = b, IncomeStreamId = stream, EtpCode = "O", PayeeEtpPaymentDate = new DateTime(2026, 7, 11), PayeeTotalEtpPaygwAmount = 5M });
        Insert(c, "payee_deduction", new { PayeeId = b, DeductionType = "W", PayeeDeductionAmount = 12.5M });
        Insert(c, "payee_rfb", new { PayeeId = b, RfbExemptionStatusCode = "T", PayeeRfbAmount = 1000M });
        Insert(c, "payee_super_entitlement", new { PayeeId = b, SuperEntitlementTypeCode = "L", SuperEntitlementAmount = 230M });
        // E4's single stream has no child rows, so every one of its stream lists comes back empty.
        var d = Payee(c, pe4, "E4", "111 111 111", 900M);
        Insert(c, "payee_income_stream", new { PayeeId = d, IncomeStreamTypeCode = "WHM", CountryCode = "gb", GrossAmount = 900M });

        // Each event gets two SEND headers, one plain and one U. The last two point at the same
        // events but already hold a receipt, so three headers share each event.
        return new Seeded(Header(c, "PAYEVNT0003", SbrHeaderStatus.SEND, pe3), Header(c, "PAYEVNT0003U", SbrHeaderStatus.SEND, pe3),
            Header(c, "PAYEVNT0004", SbrHeaderStatus.SEND, pe4), Header(c, "PAYEVNT0004U", SbrHeaderStatus.SEND, pe4),
            Header(c, "PAYEVNT0003", SbrHeaderStatus.SENTTOGATEWAY, pe3, "MSG-0003"), Header(c, "PAYEVNT0004", SbrHeaderStatus.RECEIVED, pe4, "MSG-0004"));
    }

    public void Dispose()
    {
        // Pooled SQLite connections could still hold the file, so the pools are cleared before the
        // delete.
        SqliteConnection.ClearAllPools();
        File.Delete(WageEasy.WePayrollDbFullName);
        NpgsqlConnection.ClearAllPools();
        using var admin = Pg("postgres");
        // The force option ends any sessions that remain, so the drop does not fail because of
        // pooled Npgsql connections.
        admin.Execute($"drop database payroll_{suffix} with (force)");
        admin.Execute($"drop database common_{suffix} with (force)");
    }
}
