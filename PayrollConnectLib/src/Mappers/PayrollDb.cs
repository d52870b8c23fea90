/*
 * Every read and write goes through Query, which calls the factory from the derived controller,
 * runs one delegate on the new connection and then disposes it, so no connection outlives a call.
 * Reading a pay event is a chain of small queries on that one connection. It fetches the event
 * row, then each payee id in Id order, then that payee's child rows. The SbrUtils helpers turn
 * these views into records, which SuperChoicePayload writes as XML and AagPayload as JSON. The
 * save methods map a gateway status to SbrHeaderStatus through static tables and update
 * sbr_header, or pay_event.StpResponse, found by header id.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Xml.Serialization;
using Dapper;
using Newtonsoft.Json;
using SbrConnectUtilsLib;
using SbrConnectUtilsLib.HIA.v1;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using WebApiViewModels.SuperChoice;
using static WebApiViewModels.Utils.SbrEnums;

namespace MeridianConnectLib.Mappers
{
    /// <summary>
    /// The SBR headers and pay events of a payroll database, Meridian's or WageEasy's: rows become
    /// view models and payloads here, and the gateways' answers are written back. Both databases
    /// share the tables of Schema/ and this code.
    /// </summary>
    public class PayrollDb
    {
        /// <summary>
        /// Each call yields a fresh open connection that Query disposes.
        /// </summary>
        readonly Func<DbConnection> open;

        protected PayrollDb(Func<DbConnection> open)
        {
            this.open = open;
        }

        /// <summary>
        /// The delegate must fully materialize its result, because the connection is disposed when
        /// it returns. This is why the read methods end their lazy Select chains with ToList inside
        /// it.
        /// </summary>
        T Query<T>(Func<DbConnection, T> query)
        {
            using (var connection = open())
                return query(connection);
        }

        /// <summary>
        /// The affected row count is discarded, so an id with no matching header updates nothing
        /// and raises no error.
        /// </summary>
        void Execute(string sql, object values) => Query(c => c.Execute(sql, values));

        /// <summary>
        /// Gives null when no header has this id; Id is aliased to fill SbrHeaderId.
        /// </summary>
        public SbrHeader GetSbrHeaderById(int id) =>
            Query(c => c.QuerySingleOrDefault<SbrHeader>("select Id as SbrHeaderId, ServiceType, Status, ReceiptId from sbr_header where Id = @id", new { id }));

        /// <summary>
        /// PayeeRecordCount is counted from pay_event_payee, so an event with two payees reports 2.
        /// The gross total is copied into the column name the view expects.
        /// </summary>
        const string PayEvent = "select e.*, e.PayerTotalGrossPayments as PayerTotalGrossPaymentsAmount, (select count(*) from pay_event_payee p where p.PayEventId = e.Id) as PayeeRecordCount from pay_event e where e.Id = (select PayEventId from sbr_header where Id = @id)";
        /// <summary>
        /// Ordering by Id keeps the employee records in the order the payees were inserted.
        /// </summary>
        const string PayeeIds = "select p.Id from pay_event_payee p where p.PayEventId = (select PayEventId from sbr_header where Id = @id) order by p.Id";
        const string Payee = "select p.*, p.PayeeTaxOffsetVariationAmount as TaxOffsetAmount from pay_event_payee p where p.Id = @payee";

        /// <summary>
        /// Buffers the rows into a list while the connection is still open.
        /// </summary>
        static List<T> Rows<T>(DbConnection c, string sql, object values) => c.Query<T>(sql, values).ToList();

        /// <summary>
        /// The records of the header's pay event; none (default) when the header or its pay event is missing.
        /// </summary>
        protected (PAYEVNT0003, List<PAYEVNTEMP0003>) ReadPayEvnt0003(int id, bool isUpdate) => Query(c =>
            c.QuerySingleOrDefault<PayEvnt0003View>(PayEvent, new { id }) is not PayEvnt0003View payer ? default :
            (SbrUtils.GeneratePayEvntPayloadDb(payer, isUpdate),
             c.Query<int>(PayeeIds, new { id }).Select(payee => SbrUtils.GeneratePayEvntEmpPayloadDb(
                 c.QuerySingle<PayEvnt0003EmpView>(Payee, new { payee }),
                 Rows<PayEvnt0003EmpEtpView>(c, "select * from payee_etp where PayeeId = @payee order by Id", new { payee }),
                 Rows<PayEvnt0003EmpAllowanceItemView>(c, "select * from payee_allowance where PayeeId = @payee order by Id", new { payee }),
                 Rows<PayEvnt0003EmpDeductionItemView>(c, "select * from payee_deduction where PayeeId = @payee order by Id", new { payee }))).ToList()));

        /// <summary>
        /// Per payee, deduction, rfb and super rows are matched by PayeeId. Each income stream then
        /// gets its own group of lists matched by IncomeStreamId. Allowances and ETPs are matched
        /// by IncomeStreamId here but by PayeeId in ReadPayEvnt0003, so a row with only PayeeId set
        /// appears in a 0003 read but in no 0004 stream. A payee without streams gets an empty
        /// stream list. Query count: 2 + 4 per payee + 6 per stream.
        /// </summary>
        protected (PAYEVNT0004, List<PAYEVNTEMP0004>) ReadPayEvnt0004(int id, bool isUpdate) => Query(c =>
            c.QuerySingleOrDefault<PayEvnt0004View>(PayEvent, new { id }) is not PayEvnt0004View payer ? default :
            (SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(payer, isUpdate),
             c.Query<int>(PayeeIds, new { id }).Select(payee => SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(
                 c.QuerySingle<PayEvnt0004EmpView>(Payee, new { payee }),
                 Rows<PayEvnt0004EmpDeductionItemView>(c, "select * from payee_deduction where PayeeId = @payee order by Id", new { payee }),
                 Rows<PayEvnt0004EmpRfbView>(c, "select * from payee_rfb where PayeeId = @payee order by Id", new { payee }),
                 Rows<PayEvnt0004EmpSuperEntitlementYtdView>(c, "select * from payee_super_entitlement where PayeeId = @payee order by Id", new { payee }),
                 c.Query<int>("select Id from payee_income_stream where PayeeId = @payee order by Id", new { payee }).Select(stream => new PayEvnt0004EmpIncomeStreamItem
                 {
                     PayEvnt0004EmpIncomeStreamView = c.QuerySingle<PayEvnt0004EmpIncomeStreamView>("select * from payee_income_stream where Id = @stream", new { stream }),
                     PayEvnt0004EmpPaidLeaveViewList = Rows<PayEvnt0004EmpPaidLeaveView>(c, "select * from stream_paid_leave where IncomeStreamId = @stream order by Id", new { stream }),
                     PayEvnt0004EmpAllowanceItemViewList = Rows<PayEvnt0004EmpAllowanceItemView>(c, "select AllowanceType as AllowanceTypeCode, OtherAllowanceType as OtherAllowanceTypeDescription, PayeeAllowanceAmount from payee_allowance where IncomeStreamId = @stream order by Id", new { stream }),
                     PayEvnt0004EmpSalarySacrificeViewList = Rows<PayEvnt0004EmpSalarySacrificeView>(c, "select * from stream_salary_sacrifice where IncomeStreamId = @stream order by Id", new { stream }),
                     PayEvnt0004EmpLumpSumPaymentViewList = Rows<PayEvnt0004EmpLumpSumPaymentView>(c, "select * from stream_lump_sum where IncomeStreamId = @stream order by Id", new { stream }),
                     PayEvnt0004EmpEtpViewList = Rows<PayEvnt0004EmpEtpView>(c, "select * from payee_etp where IncomeStreamId = @stream order by Id", new { stream })
                 }).ToList())).ToList()));

        /// <summary>
        /// The SuperChoice payload: the PAYEVNT record followed by its PAYEVNTEMP records in one
        /// payrollReportingRequest element; empty without a pay event.
        /// </summary>
        protected static string SuperChoicePayload<TPayEvnt, TPayEvntEmp>((TPayEvnt payEvnt, List<TPayEvntEmp> payees) records)
        {
            // A null pay event means the read returned default, which leaves payees null too, so
            // the check must come before payees is iterated.
            if (records.payEvnt == null)
                return "";
            // Each record takes its own line. One event and two payees give the opening tag, three
            // record lines and the closing tag.
            return "<payrollReportingRequest>\n" + Xml(records.payEvnt) + "\n"
                + string.Concat(records.payees.Select(p => Xml(p) + "\n")) + "</payrollReportingRequest>";
        }

        static string Xml<T>(T record)
        {
            // An empty prefix mapped to an empty namespace keeps XmlSerializer from adding its
            // default xsi and xsd declarations.
            var ns = new XmlSerializerNamespaces();
            ns.Add("", "");
            return SbrUtils.SerializeToString(typeof(T), record, ns);
        }

        /// <summary>
        /// The AAG payload: the same records as JSON, with the software that lodges them; empty without a pay event.
        /// </summary>
        protected string AagPayload<TPayEvnt, TPayEvntEmp>(int id, (TPayEvnt payEvnt, List<TPayEvntEmp> payees) records, string bmsName, string bmsVersion, string bmsVendor, string productId, string softwareSubscriptionId) =>
            records.payEvnt == null ? "" : JsonConvert.SerializeObject(new BatchLodgeRequest<TPayEvnt, TPayEvntEmp>
            {
                ServiceType = GetSbrHeaderById(id).ServiceType.Trim(), ProductId = productId, SoftwareSubscriptionId = softwareSubscriptionId,
                BmsName = bmsName, BmsVersion = bmsVersion, BmsVendor = bmsVendor, PayEvnt = records.payEvnt, PayEvntEmps = records.payees
            });

        /// <summary>
        /// Payload is overwritten only when a non-empty value arrives. Passing "" or null makes
        /// nullif yield null, so coalesce keeps the stored payload.
        /// </summary>
        public void SaveExceptionToSbrHeader(int id, string shortError, string detailedError, string payload) =>
            Execute("update sbr_header set Status = @status, Message = @shortError, DetailedMessage = @detailedError, Payload = coalesce(nullif(@payload, ''), Payload) where Id = @id",
                new { id, status = (int)SbrHeaderStatus.ERROR, shortError, detailedError, payload });

        /// <summary>
        /// A messageStatus that is not in this table throws KeyNotFoundException at lookup. The
        /// gateway's RECEIVED maps to SENTTOGATEWAY and INPROGRESS maps to RECEIVED.
        /// </summary>
        static readonly Dictionary<messageStatus, SbrHeaderStatus> superChoiceStatus = new()
        {
            [messageStatus.RECEIVED] = SbrHeaderStatus.SENTTOGATEWAY, [messageStatus.INPROGRESS] = SbrHeaderStatus.RECEIVED,
            [messageStatus.SUCCESSFUL] = SbrHeaderStatus.SUCCESS, [messageStatus.FAILED] = SbrHeaderStatus.FAILED,
            [messageStatus.ERROR] = SbrHeaderStatus.ERROR, [messageStatus.REPORTEXPORTED] = SbrHeaderStatus.EXPORTED
        };

        /// <summary>
        /// DetailedMessage is set to null, the response is stored as XML, and messageId becomes the
        /// receipt.
        /// </summary>
        public void SaveResponseToSbrHeader(int id, payrollReportingResponse response, string payload) =>
            SaveResponse(id, superChoiceStatus[response.messageStatus], response.statusDescription, null, payload, Xml(response), response.messageId);

        /// <summary>
        /// Only these four Aag statuses map; any other value throws at lookup.
        /// </summary>
        static readonly Dictionary<AagEnums.AagPayloadStatus, SbrHeaderStatus> aagStatus = new()
        {
            [AagEnums.AagPayloadStatus.AwaitingResponse] = SbrHeaderStatus.SENTTOGATEWAY, [AagEnums.AagPayloadStatus.Success] = SbrHeaderStatus.SUCCESS,
            [AagEnums.AagPayloadStatus.Failed] = SbrHeaderStatus.FAILED, [AagEnums.AagPayloadStatus.ErrorResponse] = SbrHeaderStatus.ERROR
        };

        public void SaveResponseToSbrHeader(int id, AagEnums.AagPayloadStatus status, string response, string detailedResponse, string payloadJson, string responseJson, string receiptId) =>
            SaveResponse(id, aagStatus[status], response, detailedResponse, payloadJson, responseJson, receiptId);

        /// <summary>
        /// Status, Message, DetailedMessage and Response are always replaced. Payload is kept when
        /// the new one is empty or null. ReceiptId is kept only when null, so a header holding
        /// "MSG-0003" keeps it for null but is blanked by "".
        /// </summary>
        void SaveResponse(int id, SbrHeaderStatus status, string message, string detailedMessage, string payload, string response, string receiptId) =>
            Execute("update sbr_header set Status = @status, Message = @message, DetailedMessage = @detailedMessage, Payload = coalesce(nullif(@payload, ''), Payload), Response = @response, ReceiptId = coalesce(@receiptId, ReceiptId) where Id = @id",
                new { id, status = (int)status, message, detailedMessage, payload, response, receiptId });

        /// <summary>
        /// The pay event is found through the header, so every header that shares that event sees
        /// the same StpResponse.
        /// </summary>
        public void SavePayEvntExportMsgToPayEvent(int id, string msg) =>
            Execute("update pay_event set StpResponse = @msg where Id = (select PayEventId from sbr_header where Id = @id)", new { id, msg });

        /// <summary>
        /// C# concatenates a null description as empty. Trim then drops the trailing space, giving
        /// for example "PAYEVNT SUCCESSFUL".
        /// </summary>
        public void SaveResponseToPayEvent(int id, payrollReportingResponse response) =>
            SavePayEvntExportMsgToPayEvent(id, ("PAYEVNT " + response.messageStatus + " " + response.statusDescription).Trim());

        /// <summary>
        /// Builds the same shape from the batch query's status and message.
        /// </summary>
        public void SaveResponseToPayEvent(int id, BatchLodgeQueryResult result) =>
            SavePayEvntExportMsgToPayEvent(id, ("PAYEVNT " + result.BatchLodgeQueryResponse.Status + " " + result.BatchLodgeQueryResponse.Message).Trim());
    }
}
