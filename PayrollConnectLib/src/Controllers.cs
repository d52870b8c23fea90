/*
 * Binds the shared PayrollDb reading and saving code to one kind of install. Each mapper adds one
 * public method that reads a 0003 or 0004 pay event and turns it into a SuperChoice XML or Aag
 * JSON payload. Each controller only hands its context's open method down as the connection
 * factory. The same SQL therefore runs against PostgreSQL for Meridian and against the SQLite file
 * for WageEasy. AagDbManager works differently: it holds one open connection to the common
 * database for its whole lifetime and must be disposed.
 */
using System;
using System.Data.Common;
using MeridianConnectLib.Mappers;

namespace MeridianConnectLib.Mappers
{
    public class SuperChoiceMapper0003 : PayrollDb
    {
        /// <summary>
        /// The constructor is protected, so a mapper is only used through a controller that
        /// supplies the factory.
        /// </summary>
        protected SuperChoiceMapper0003(Func<DbConnection> open) : base(open) { }

        /// <summary>
        /// Returns an empty string when the header or its pay event is missing, because
        /// ReadPayEvnt0003 then gives default.
        /// </summary>
        public string GetPayEvnt003BySbrHeaderId(int id, bool isUpdate) => SuperChoicePayload(ReadPayEvnt0003(id, isUpdate));
    }

    public class SuperChoiceMapper0004 : PayrollDb
    {
        protected SuperChoiceMapper0004(Func<DbConnection> open) : base(open) { }

        public string GetPayEvnt0004BySbrHeaderId(int id, bool isUpdate) => SuperChoicePayload(ReadPayEvnt0004(id, isUpdate));
    }

    public class AagMapper0003 : PayrollDb
    {
        protected AagMapper0003(Func<DbConnection> open) : base(open) { }

        /// <summary>
        /// The id is passed twice because AagPayload reads the header again to get its ServiceType.
        /// </summary>
        public string GetPayEvnt0003BySbrHeaderId(int id, bool isUpdate, string bmsName, string bmsVersion, string bmsVendor, string productId, string softwareSubscriptionId) =>
            AagPayload(id, ReadPayEvnt0003(id, isUpdate), bmsName, bmsVersion, bmsVendor, productId, softwareSubscriptionId);
    }

    public class AagMapper0004 : PayrollDb
    {
        protected AagMapper0004(Func<DbConnection> open) : base(open) { }

        public string GetPayEvnt0004BySbrHeaderId(int id, bool isUpdate, string bmsName, string bmsVersion, string bmsVendor, string productId, string softwareSubscriptionId) =>
            AagPayload(id, ReadPayEvnt0004(id, isUpdate), bmsName, bmsVersion, bmsVendor, productId, softwareSubscriptionId);
    }
}

namespace MeridianConnectLib.Controllers
{
    /// <summary>
    /// No connection opens here; OpenPayroll runs once for each query, against whatever settings
    /// ctx holds at that time.
    /// </summary>
    public class SbrController : PayrollDb { public SbrController(MeridianDbContext ctx) : base(ctx.OpenPayroll) { } }
    public class SuperChoiceController : SuperChoiceMapper0003 { public SuperChoiceController(MeridianDbContext ctx) : base(ctx.OpenPayroll) { } }
    public class SuperChoiceController0004 : SuperChoiceMapper0004 { public SuperChoiceController0004(MeridianDbContext ctx) : base(ctx.OpenPayroll) { } }
    public class AagController0003 : AagMapper0003 { public AagController0003(MeridianDbContext ctx) : base(ctx.OpenPayroll) { } }
    public class AagController0004 : AagMapper0004 { public AagController0004(MeridianDbContext ctx) : base(ctx.OpenPayroll) { } }
}

namespace WageEasyConnectLib.Controllers
{
    /// <summary>
    /// ctx.Open points every query at the SQLite file, with the same SQL and the same mapping as
    /// the Meridian controllers.
    /// </summary>
    public class WeSbrController : PayrollDb { public WeSbrController(WageEasyDbContext ctx) : base(ctx.Open) { } }
    public class WeSuperChoiceController : SuperChoiceMapper0003 { public WeSuperChoiceController(WageEasyDbContext ctx) : base(ctx.Open) { } }
    public class WeSuperChoiceController0004 : SuperChoiceMapper0004 { public WeSuperChoiceController0004(WageEasyDbContext ctx) : base(ctx.Open) { } }
    public class WeAagController0003 : AagMapper0003 { public WeAagController0003(WageEasyDbContext ctx) : base(ctx.Open) { } }
    public class WeAagController0004 : AagMapper0004 { public WeAagController0004(WageEasyDbContext ctx) : base(ctx.Open) { } }
}

namespace MeridianConnectLib.Managers
{
    using Dapper;

    // The AAG token of a Meridian install, kept in its common database.
    public class AagDbManager : IDisposable
    {
        /// <summary>
        /// Opened once in the constructor and shared by every call until Dispose.
        /// </summary>
        readonly DbConnection connection;

        public AagDbManager(MeridianDbContext ctx)
        {
            // A common database that cannot be reached makes construction itself throw.
            connection = ctx.OpenCommon();
        }

        /// <summary>
        /// An empty table gives "". If there are several rows, the first one returned is used, in
        /// no set order.
        /// </summary>
        public string GetAagToken() => connection.QueryFirstOrDefault<string>("select Token from aag_token") ?? "";

        public void SetAagToken(string token)
        {
            // The delete and the insert commit together, so the table is left with exactly one
            // token. If the insert fails, disposing the uncommitted transaction rolls back and the
            // old token remains.
            using var transaction = connection.BeginTransaction();
            connection.Execute("delete from aag_token", transaction: transaction);
            connection.Execute("insert into aag_token (Token) values (@token)", new { token }, transaction);
            transaction.Commit();
        }

        /// <summary>
        /// Disposing also closes the connection that every token call depends on.
        /// </summary>
        public void Dispose() => connection.Dispose();
    }
}
