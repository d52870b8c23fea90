/*
 * Runs one gateway request for a payroll event header and records the outcome in the payroll
 * database. The constructor picks a Meridian or WageEasy database context from DbType. It then
 * loads the header to decide the service type, message id and pay event type, and builds a
 * SuperChoiceConnect for the resulting URI. ProcessRequest reads the XML payload and dispatches on
 * the service type to a POST, a GET or a file export. It turns the HTTP reply into a
 * payrollReportingResponse and writes the response or error back through the controller that
 * matches the database type and PAYEVNT version, returning an McsExitCodes value.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security;
using System.Xml.Serialization;

using WebApiViewModels.Utils;
using System.Linq;

using MeridianConnectLib;
using WageEasyConnectLib;
using MeridianConnectLib.Controllers;
using WageEasyConnectLib.Controllers;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SuperChoice;
using System.Web.Http;
using ClientServicesConfigLib;


namespace SbrConnectLib
{
    /// <summary>
    /// AuthenticateCredential makes the constructor skip the header lookup and only test the
    /// credentials. StpProcess takes the service from the header's status.
    /// </summary>
    public enum SuperChoiceOption
    {
        AuthenticateCredential,
        StpProcess
    }

    /// <summary>
    /// Unknown is first, so it is the default value, and ProcessRequest answers it with
    /// InvalidParamsError.
    /// </summary>
    public enum SuperChoiceServiceTypes
    {
        Unknown,
        AuthenticateCredential,
        PreSubmitReport,
        PreSubmitUpdate,
        SubmitReport,
        SubmitUpdate,
        GetResult,
        ExportXMLReport
    }

    /// <summary>
    /// The values are fixed explicitly, so adding or reordering members does not change the numbers
    /// callers receive.
    /// </summary>
    public enum McsExitCodes
    {
        Success                 = 0,
        InvalidParamsError      = 1,
        DbConnectError          = 2,
        HttpConnectError        = 3,
        UnauthorisedError       = 4,
        UnknownError            = 10,
        ExportXMLReportError    = 11,
        DataMappingError        = 12,
    }

    public class SuperChoiceWorkFlow
    {
        public SuperChoiceParameters SuperChoiceParams { get; set; }
        /// <summary>
        /// Every catch block in ProcessRequest invokes this without a null check, so it must be
        /// assigned before any request that may fail.
        /// </summary>
        public progressLogsHandler progLogs;

        /// <summary>
        /// Clears the message shared by all instances. ProcessRequest calls this first so that text
        /// from an earlier run is not carried over.
        /// </summary>
        public static void ResetLogMessage()
        {
            _loggedString = "";

        }


        /// <summary>
        /// Static, so every instance shares it. LogMessage overwrites rather than appends, so only
        /// the latest error reported by SuperChoiceConnect is kept.
        /// </summary>
        private static string _loggedString = "";
        private static void LogMessage(string logString)
        {
            _loggedString = logString;
        }

        /// <summary>
        /// The constructor creates only one of these contexts, chosen by DbType. The other stays
        /// null, and each is passed on only along the branch that selected it.
        /// </summary>
        private MeridianDbContext ctx = null;
        private WageEasyDbContext weCtx = null;

        /// <summary>
        /// Null for export runs, where no gateway call is made.
        /// </summary>
        private SuperChoiceConnect scc;

        /// <summary>
        /// Dispatches on the same DbType test as the constructor, so the controller always receives
        /// the context that was created. Callers treat a null result as a missing header.
        /// </summary>
        private SbrHeader GetSbrHeaderById(int headerId)
        {
            SbrHeader sbrHdr = null;

            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                SbrController sbrControler = new SbrController(ctx);
                sbrHdr = sbrControler.GetSbrHeaderById(headerId);
            }
            else
            {
                WeSbrController sbrControler = new WeSbrController(weCtx);
                sbrHdr = sbrControler.GetSbrHeaderById(headerId);
            }

            return sbrHdr;
        }

        /// <summary>
        /// The stored status integer is converted without validation, so an undefined number falls
        /// to the default case. A SEND header becomes SubmitUpdate when its service type, with
        /// trailing spaces removed, is PAYEVNT0003U or PAYEVNT0004U (for example "PAYEVNT0003U
        /// "), and SubmitReport otherwise. Headers already sent to the gateway or received are
        /// polled with GetResult.
        /// </summary>
        private static SuperChoiceServiceTypes GetSuperChoiceServiceType(SbrHeader sbrheaderrec)
        {
            var stat = (SbrEnums.SbrHeaderStatus) Enum.ToObject(typeof(SbrEnums.SbrHeaderStatus), sbrheaderrec.Status);
            switch (stat)
            {
                case SbrEnums.SbrHeaderStatus.SEND:
                    if (sbrheaderrec.ServiceType.TrimEnd() == "PAYEVNT0003U" || sbrheaderrec.ServiceType.TrimEnd() == "PAYEVNT0004U")
                    {
                        return SuperChoiceServiceTypes.SubmitUpdate;
                    }
                    return SuperChoiceServiceTypes.SubmitReport;
                case SbrEnums.SbrHeaderStatus.SENTTOGATEWAY:
                case SbrEnums.SbrHeaderStatus.RECEIVED:
                    return SuperChoiceServiceTypes.GetResult;
                default:
                    return SuperChoiceServiceTypes.Unknown;
            }
        }

        /// <summary>
        /// Enum.TryParse is case-sensitive here. "PAYEVNT0004 " maps to PAYEVNT0004 after trimming,
        /// while "payevnt0004" maps to UNKNOWN. Numeric strings also parse.
        /// </summary>
        private SbrEnums.SbrPayEventTypes GetSbrPayEventTypesFromServiceType(string serviceType)
        {

            SbrEnums.SbrPayEventTypes outState;
            if (Enum.TryParse(serviceType.TrimEnd(), out outState))
            {
                return outState;
            }
            return SbrEnums.SbrPayEventTypes.UNKNOWN;
        }

        public SuperChoiceWorkFlow(SuperChoiceParameters superChoiceParams)
        {
            SuperChoiceParams = superChoiceParams;
            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                ctx = new MeridianDbContext()
                {
                    PayrollDatabaseName = superChoiceParams.DbName,
                    PayrollServerName = superChoiceParams.DbServerName,
                    PayrollPassword = superChoiceParams.DbPassword,
                    PayrollUserName = superChoiceParams.DbUserName
                };
            }
            else
            {
                // The WageEasy context takes only the database name. The server and login fields
                // are not used on this path.
                weCtx = new WageEasyDbContext()
                {
                    WePayrollDbFullName = SuperChoiceParams.DbName
                };
            }
            
            // Credential checks use header id 0 and message id "0", so no payload is loaded and
            // nothing is saved back. Assigning ServiceType also recomputes RequestURI to the
            // authenticate endpoint.
            if (SuperChoiceParams.Option == SuperChoiceOption.AuthenticateCredential)
            {
                SuperChoiceParams.SbrHeaderId = 0;
                SuperChoiceParams.MessageId = "0";
                SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.AuthenticateCredential;
            }
            else if (SuperChoiceParams.FileName != "")
            {
                // Export
                SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.ExportXMLReport;

                // Only the FileName test picks this branch, so a null FileName, which is also
                // unequal to "", leads here too. The header is read only for its pay event type,
                // which chooses the controller that builds and saves the payload. ExportXMLReport
                // has no URI case, so RequestURI keeps whatever Environment and Gateway produced.
                SbrHeader sbrHdr = GetSbrHeaderById(SuperChoiceParams.SbrHeaderId);
                if (sbrHdr != null)
                {
                    SuperChoiceParams.SbrPayEventType = GetSbrPayEventTypesFromServiceType(sbrHdr.ServiceType);
                }
            }
            else
            {
                // The status decides the service, and the header's ReceiptId becomes the message
                // id sent in the X-Message-ID header. A missing header leaves ServiceType as
                // Unknown, which ProcessRequest rejects.
                SbrHeader sbrHdr = GetSbrHeaderById(SuperChoiceParams.SbrHeaderId);
                if (sbrHdr != null)
                {
                    SuperChoiceParams.ServiceType = GetSuperChoiceServiceType(sbrHdr);
                    SuperChoiceParams.MessageId = sbrHdr.ReceiptId;
                    SuperChoiceParams.SbrPayEventType = GetSbrPayEventTypesFromServiceType(sbrHdr.ServiceType);
                }
                else
                {
                    SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.Unknown;
                }
            }


            // Built last because SuperChoiceConnect copies RequestURI and MessageId when it is
            // constructed. Later changes to SuperChoiceParams do not reach it.
            if (SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.ExportXMLReport)
            {
                scc = new SuperChoiceConnect(SuperChoiceParams.UserId, SuperChoiceParams.Password,
                    SuperChoiceParams.ClientId, SuperChoiceParams.MessageId,
                    SuperChoiceParams.ProductId, SuperChoiceParams.RequestURI, 
                    SuperChoiceParams.BmsVendor, SuperChoiceParams.BmsName, SuperChoiceParams.BmsVersion);
            }

        }

        public McsExitCodes ProcessRequest()
        {
            ResetLogMessage();

            if (SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.ExportXMLReport)
            {
                // Each call adds another subscription to the same connection, because nothing
                // removes it. LogMessage only overwrites the shared string, so repeated
                // subscriptions store the same text.
                scc.OnLogError += LogMessage;
            }

            payrollReportingResponse gwResponse = null;
            string payload = "";

            if (SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.GetResult) // Collect the payload, if applicable to this request
            {
                // The payload is loaded outside the try block, so a database failure here
                // propagates to the caller instead of becoming an exit code. isUpdate is true only
                // for SubmitUpdate, not for PreSubmitUpdate.
                if (SuperChoiceParams.SbrHeaderId > 0)
                {
                    payload = GetPayloadFromSbrHeaderId(SuperChoiceParams.SbrHeaderId, SuperChoiceParams.ServiceType == SuperChoiceServiceTypes.SubmitUpdate);
                }
            }

            try
            {
                switch (SuperChoiceParams.ServiceType)
                {
                    case SuperChoiceServiceTypes.AuthenticateCredential:
                        // Credential checks reuse the GET path. The authenticate endpoint was
                        // already chosen for RequestURI when ServiceType was set.
                        gwResponse = GetPayrollReportResult(); // autho
                        break;
                    case SuperChoiceServiceTypes.SubmitReport:
                        gwResponse = SubmitPayrollReport(payload);
                        break;
                    case SuperChoiceServiceTypes.SubmitUpdate:
                        gwResponse = SubmitPayrollReport(payload);
                        break;
                    case SuperChoiceServiceTypes.PreSubmitReport:
                        gwResponse = SubmitPayrollReport(payload);
                        break;
                    case SuperChoiceServiceTypes.PreSubmitUpdate:
                        gwResponse = SubmitPayrollReport(payload);
                        break;
                    case SuperChoiceServiceTypes.GetResult:
                        gwResponse = GetPayrollReportResult();
                        break;
                    case SuperChoiceServiceTypes.ExportXMLReport: // This is not a Gateway service - it just exports XML from SBR
                        // ExportPayrollReport has already recorded any write failure on the
                        // header, so its code is returned directly. On success the header receives
                        // a REPORTEXPORTED response built here along with the payload, and the pay
                        // event receives an export message.
                        McsExitCodes exportResult = ExportPayrollReport(payload, SuperChoiceParams.FileName);
                        if (exportResult != McsExitCodes.Success)
                            return exportResult;
                        
                        // create a respone with the REPORT EXPORTED status
                        var payrollResp = new payrollReportingResponse { messageStatus = messageStatus.REPORTEXPORTED };
                        SaveResponseToSbrHeader(SuperChoiceParams.SbrHeaderId, payrollResp, payload);

                        SavePayEvntExportMsgToPayEvent(SuperChoiceParams.SbrHeaderId, "PAYEVNT EXPORTED");
                        
                        return exportResult;
                        
                    case SuperChoiceServiceTypes.Unknown:
                        return McsExitCodes.InvalidParamsError;
                }
            }
            catch(UnauthorizedAccessException ex)
            {
                // Raised by HandleSuperchoiceResponse for 401 and 403 replies. The header records
                // only the service type; the reply body is in the exception text passed to
                // progLogs.
                SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, "Unauthorized", "Service Type " + SuperChoiceParams.ServiceType.ToString(), payload);
                progLogs(ex.ToString());
                return McsExitCodes.UnauthorisedError;
            }
            catch (HttpResponseException ex)
            {
                // In this file, raised for non-success replies other than 401, 403 and a 400 with
                // a body. The header stores the reason phrase and the body.
                if (ex.Response != null)
                {
                    SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, ex.Response.ReasonPhrase,
                        ex.Response.Content.ReadAsStringAsync().Result, payload);
                }
                progLogs(ex.ToString());
                return McsExitCodes.UnknownError;
            }
            catch (Exception ex)
            {
                // Covers any other failure, such as a network error rethrown by SuperChoiceConnect
                // or an XML deserialization error, and stores its message and full text. In every
                // catch, the save is skipped when SbrHeaderId is 0.
                SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, ex.Message,
                    "Service Type " + SuperChoiceParams.ServiceType.ToString() + "\r\n" + ex.ToString(), payload);
                progLogs(ex.ToString());
                return McsExitCodes.UnknownError;
            }


            // From here on just process the payrollReportingResponse
            if (gwResponse != null)
            {
                // A success reply with an empty body yields null, so nothing is saved yet Success
                // is still returned. The header and then the pay event are updated, and both are
                // skipped for header id 0.
                SaveResponseToSbrHeader(SuperChoiceParams.SbrHeaderId, gwResponse, payload);
                SaveResponseToPayEvent(SuperChoiceParams.SbrHeaderId, gwResponse);
            }

            return McsExitCodes.Success;

        }

        /// <summary>
        /// Selects one of four controllers. The database type picks Meridian or WageEasy, and
        /// PAYEVNT0004 or its update variant picks the 0004 controller. Every other pay event type,
        /// UNKNOWN included, uses the 0003 controller.
        /// </summary>
        public string GetPayloadFromSbrHeaderId(int headerId, bool isUpdate)
        {
            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                switch (SuperChoiceParams.SbrPayEventType)
                {
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                        var sc0004 = new SuperChoiceController0004(ctx);
                        return sc0004.GetPayEvnt0004BySbrHeaderId(headerId, isUpdate);
                    default:
                        var sc = new SuperChoiceController(ctx);
                        return sc.GetPayEvnt003BySbrHeaderId(headerId, isUpdate);
                }
            }
            else
            {
                switch (SuperChoiceParams.SbrPayEventType)
                {
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                        var sc0004 = new WeSuperChoiceController0004(weCtx);
                        return sc0004.GetPayEvnt0004BySbrHeaderId(headerId, isUpdate);
                    default:
                        var sc = new WeSuperChoiceController(weCtx);
                        return sc.GetPayEvnt003BySbrHeaderId(headerId, isUpdate);
                }
            }
        }

        /// <summary>
        /// File.WriteAllText creates or overwrites the file and writes UTF-8 without a byte order
        /// mark. Failures are stored on the header and mapped to ExportXMLReportError rather than
        /// rethrown.
        /// </summary>
        public McsExitCodes ExportPayrollReport(string payload, string filename)
        {
            try
            {
                File.WriteAllText(filename, payload);
                return McsExitCodes.Success;

            }
            catch (Exception ex)
            {
                SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, ex.Message, "Service Type " + SuperChoiceParams.ServiceType.ToString() + "\r\n" + ex.Message, payload);
                return McsExitCodes.ExportXMLReportError;
            }
        }


        public payrollReportingResponse SubmitPayrollReport(string payload)
        {
            HttpResponseMessage resp = scc.PostPayload(payload);
            return HandleSuperchoiceResponse(resp);
        }

        public payrollReportingResponse GetPayrollReportResult()
        {
            HttpResponseMessage resp = scc.GetAsyncResponse();
            return HandleSuperchoiceResponse(resp);
        }

        /// <summary>
        /// Maps the reply to a payrollReportingResponse or an exception. A 2xx with a body is
        /// deserialized and a 2xx with an empty body gives null. A 401 or 403 throws
        /// UnauthorizedAccessException, a 400 with a body is deserialized like a success, and every
        /// other status throws HttpResponseException. For example, a 404 ends in
        /// HttpResponseException, which ProcessRequest maps to UnknownError.
        /// </summary>
        private static payrollReportingResponse HandleSuperchoiceResponse(HttpResponseMessage resp)
        {
            if (resp.IsSuccessStatusCode)
            {
                var respXml = resp.Content.ReadAsStringAsync();
                if (respXml.Result != "")
                {
                    XmlSerializer xmlSerializer = new XmlSerializer(typeof(payrollReportingResponse));
                    // The body is read again as a stream after being read as a string. This works
                    // because the content was fully buffered when the response arrived.
                    var result = xmlSerializer.Deserialize(resp.Content.ReadAsStreamAsync().Result) as payrollReportingResponse;
                    return result;
                }

                return null;
            }
            // Authorization issues reported differently from Gateway
            if (resp.StatusCode == HttpStatusCode.Forbidden || resp.StatusCode == HttpStatusCode.Unauthorized)
            {
                var ex = resp.Content.ReadAsStringAsync().Result;
                throw new UnauthorizedAccessException(resp.StatusCode.ToString() + ". Error: " + ex);
            }
            if (resp.StatusCode == HttpStatusCode.BadRequest)
            {
                var ex = resp.Content.ReadAsStringAsync().Result;
                if (ex != "")
                {
                    XmlSerializer xmlSerializer = new XmlSerializer(typeof(payrollReportingResponse));
                    // A 400 with an XML body is returned as an ordinary response, so the gateway's
                    // rejection details are saved to the header and the pay event like any other
                    // result.
                    var result = xmlSerializer.Deserialize(resp.Content.ReadAsStreamAsync().Result) as payrollReportingResponse;
                    return result;

                }
                throw new HttpResponseException(resp);
            }

            throw new HttpResponseException(resp);
        }

        /// <summary>
        /// A header id of 0 or less, as in credential checks, saves nothing. The controller is
        /// chosen by database type and PAYEVNT version, as in GetPayloadFromSbrHeaderId.
        /// </summary>
        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payload)
        {
            if (sbrHeaderId > 0)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            var sc0004 = new SuperChoiceController0004(ctx);
                            sc0004.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                        default:
                            var sc = new SuperChoiceController(ctx);
                            sc.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                    }
                }
                else
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            var sc0004 = new WeSuperChoiceController0004(weCtx);
                            sc0004.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                        default:
                            var sc = new WeSuperChoiceController(weCtx);
                            sc.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Skips header ids of 0 or less and null responses. On Meridian databases the 0003
        /// controller saves every pay event type, while on WageEasy databases the controller is
        /// chosen by PAYEVNT version.
        /// </summary>
        public void SaveResponseToSbrHeader(int sbrHeaderId, payrollReportingResponse response, string payload)
        {
            if (sbrHeaderId > 0 && response != null)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    var sc = new SuperChoiceController(ctx);
                    sc.SaveResponseToSbrHeader(sbrHeaderId, response, payload);
                }
                else
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            var sc0004 = new WeSuperChoiceController0004(weCtx);
                            sc0004.SaveResponseToSbrHeader(sbrHeaderId, response, payload);
                            break;
                        default:
                            var sc = new WeSuperChoiceController(weCtx);
                            sc.SaveResponseToSbrHeader(sbrHeaderId, response, payload);
                            break;
                    }

                }
            }
        }

        /// <summary>
        /// Uses the same guards as SaveResponseToSbrHeader, but both database types choose the
        /// controller by PAYEVNT version.
        /// </summary>
        public void SaveResponseToPayEvent(int sbrHeaderId, payrollReportingResponse response)
        {
            if (sbrHeaderId > 0 && response != null)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {

                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            var sc0004 = new SuperChoiceController0004(ctx);
                            sc0004.SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                        default:
                            var sc = new SuperChoiceController(ctx);
                            sc.SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                    }
                }
                else
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            var sc0004 = new WeSuperChoiceController0004(weCtx);
                            sc0004.SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                        default:
                            var sc = new WeSuperChoiceController(weCtx);
                            sc.SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Only Meridian databases are written. With any other DbType, a header id of 0 or less, or
        /// a null message, the call has no effect.
        /// </summary>
        public void SavePayEvntExportMsgToPayEvent(int sbrHeaderId, string msg)
        {
            if (sbrHeaderId > 0 && msg != null)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            var sc0004 = new SuperChoiceController0004(ctx);
                            sc0004.SavePayEvntExportMsgToPayEvent(sbrHeaderId, msg);
                            break;
                        default:
                            var sc = new SuperChoiceController(ctx);
                            sc.SavePayEvntExportMsgToPayEvent(sbrHeaderId, msg);
                            break;
                    }
                }
            }
        }

    }
}
