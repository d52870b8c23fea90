/*
 * Runs one request against the ATO gateway (AAG) for payroll SBR records held in either a Meridian
 * or a WageEasy database. The constructor chooses the database context from DbType. It then fills
 * in the service type, message id and pay event type either from the stored SBR header or from
 * fixed credential-check values. ProcessRequest uses those values to build a payload, obtain a
 * token, and then either lodge the report or query its result. Every read and write goes through a
 * controller picked by database type and, mostly, by pay event type (0004/0004U versus everything
 * else). The constructor must run first, and progLogs must be assigned before ProcessRequest,
 * because each catch block invokes it.
 */
using MeridianConnectLib;
using MeridianConnectLib.Controllers;
using MeridianConnectLib.Mappers;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.Utils;
using static WebApiViewModels.Utils.SbrEnums;
using WebApiViewModels.SbrViewModels;
using SbrConnectUtilsLib;
using ClientServicesConfigLib;
using SbrConnectUtilsLib.HIA.v1;
using WageEasyConnectLib;
using WageEasyConnectLib.Controllers;

namespace SbrConnectLib
{
    /// <summary>
    /// Holds the parameters and one database context for a single gateway request; the constructor
    /// mutates the shared SuperChoiceParams object it is given, so the caller sees the resolved
    /// ServiceType, MessageId and SbrPayEventType.
    /// </summary>
    public class AagWorkflow
    {
        // Parameters
        public SuperChoiceParameters SuperChoiceParams { get; set; }

        // Caller's progress log handler
        public WebApiViewModels.SbrViewModels.progressLogsHandler progLogs;

        // Database contexts
        private readonly MeridianDbContext ctx = null;
        /// <summary>
        /// Set only when DbType is not the Meridian string; otherwise it stays null and ctx is used
        /// instead, so the two contexts are never both populated.
        /// </summary>
        private WageEasyDbContext weCtx = null;

        /// <summary>
        /// Validates the parameters, builds the matching context, then resolves the request type,
        /// which needs that context already built for the header lookup.
        /// </summary>
        public AagWorkflow(SuperChoiceParameters superChoiceParams)
        {
            SuperChoiceParams = superChoiceParams;

            // Only an exactly empty FileName is accepted; a null FileName also throws, since null
            // != "" is true.
            if (SuperChoiceParams.FileName != "")
                throw new Exception("Access ATO Gateway (AAG) doesn't support exporting payloads.");

            // Database configuration
            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                // The Meridian context is built from the four server credentials in the
                // parameters.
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
                // Any DbType other than the exact Meridian string, including null or a differently
                // cased value, falls into this WageEasy branch, which uses only DbName.
                weCtx = new WageEasyDbContext
                {
                    WePayrollDbFullName = SuperChoiceParams.DbName
                };
            }


            // Configure ServiceType ..........
            if (SuperChoiceParams.Option == SuperChoiceOption.AuthenticateCredential)
            {
                // A credential check has no header, so id 0 makes every later
                // SaveException/SaveResponse call a no-op and ProcessRequest skips payload
                // building.
                SuperChoiceParams.SbrHeaderId = 0;
                SuperChoiceParams.MessageId = "0";
                SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.AuthenticateCredential;
            }
            else
            {
                // Reads the header through whichever context was just created above.
                var sbrhdrrec = GetSbrHeaderById(SuperChoiceParams.SbrHeaderId);
                // When the header is missing, ServiceType becomes Unknown, which ProcessRequest
                // rejects with InvalidParamsError; MessageId and SbrPayEventType then keep
                // whatever the caller passed in.
                if (sbrhdrrec != null)
                {
                    SuperChoiceParams.ServiceType = GetSuperChoiceServiceType(sbrhdrrec);
                    // The receipt stored by an earlier lodgement becomes the id that a GetResult
                    // query sends to the gateway.
                    SuperChoiceParams.MessageId = sbrhdrrec.ReceiptId;
                    SuperChoiceParams.SbrPayEventType = GetSbrPayEventTypesFromServiceType(sbrhdrrec.ServiceType);
                }
                else
                    SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.Unknown;
            }
        }

        /// <summary>
        /// Dispatches to the Meridian or WageEasy SBR controller by DbType; the result may be null
        /// when no header matches.
        /// </summary>
        private SbrHeader GetSbrHeaderById(int headerId)
        {
            SbrHeader sbrhdrrec = null;
            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                var sbrCtrl = new SbrController(ctx);
                sbrhdrrec = sbrCtrl.GetSbrHeaderById(headerId);
            }
            else
            {
                var sbrCtrl = new WeSbrController(weCtx);
                sbrhdrrec = sbrCtrl.GetSbrHeaderById(headerId);
            }
            return sbrhdrrec;
        }

        /// <summary>
        /// Maps the stored numeric status to a request type. For example, status SEND with
        /// ServiceType "PAYEVNT0004U  " trims to an update and gives SubmitUpdate, while SEND with
        /// "PAYEVNT0003" gives SubmitReport. SENTTOGATEWAY or RECEIVED gives GetResult. Any other
        /// status, including numbers with no named member, gives Unknown.
        /// </summary>
        private static SuperChoiceServiceTypes GetSuperChoiceServiceType(SbrHeader sbrheaderrec) =>
            (SbrHeaderStatus)Enum.ToObject(typeof(SbrHeaderStatus), sbrheaderrec.Status) switch
            {
                SbrHeaderStatus.SEND => (sbrheaderrec.ServiceType.TrimEnd() == "PAYEVNT0003U" || sbrheaderrec.ServiceType.TrimEnd() == "PAYEVNT0004U") ? SuperChoiceServiceTypes.SubmitUpdate : SuperChoiceServiceTypes.SubmitReport,
                SbrHeaderStatus.SENTTOGATEWAY or SbrHeaderStatus.RECEIVED => SuperChoiceServiceTypes.GetResult,
                _ => SuperChoiceServiceTypes.Unknown,
            };

        /// <summary>
        /// Trailing spaces are trimmed before parsing so padded stored values still match enum
        /// names; anything unparsable becomes UNKNOWN, which the payload and save methods treat
        /// like 0003.
        /// </summary>
        private SbrPayEventTypes GetSbrPayEventTypesFromServiceType(string serviceType) =>
            Enum.TryParse(serviceType.TrimEnd(), out SbrPayEventTypes payEventType) ? payEventType : SbrPayEventTypes.UNKNOWN;

        /// <summary>
        /// Returns an exit code instead of throwing for gateway failures, and records each failure
        /// against the header when a header id is set.
        /// </summary>
        public McsExitCodes ProcessRequest()
        {
            // ExportXMLReport is rejected here as well as in the constructor path, because this
            // workflow can only talk to the gateway.
            if (SuperChoiceParams.ServiceType == SuperChoiceServiceTypes.ExportXMLReport || SuperChoiceParams.ServiceType == SuperChoiceServiceTypes.Unknown)
            {
                return McsExitCodes.InvalidParamsError;
            }


            // Stays empty for GetResult and for credential checks, so those paths send or save no
            // report payload.
            var payload = "";
            // ATO Gateway - generate payload
            if (SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.GetResult && SuperChoiceParams.SbrHeaderId > 0)
            {
                // Runs outside the try block, so a failure while building the payload propagates
                // to the caller and is not written to the header.
                payload = GetPayloadFromSbrHeaderId(SuperChoiceParams.SbrHeaderId, SuperChoiceParams.ServiceType == SuperChoiceServiceTypes.SubmitUpdate);
            }

            // A token is requested for every service type, so AuthenticateCredential succeeds only
            // if GetToken returns without throwing.
            try
            {
                // Step 1: Get AAG token
                var aagToken = AagAuthentication.GetToken(SuperChoiceParams);
                // One connection object is created per request from RequestURI and passed to the
                // submit or query helper.
                var aagc = new AagConnect(SuperChoiceParams.RequestURI);

                switch (SuperChoiceParams.ServiceType)
                {
                    // Nothing is saved here, since a credential check has header id 0.
                    case SuperChoiceServiceTypes.AuthenticateCredential:
                        {
                            // No more to do. AAG Token has been verified valid.
                            return McsExitCodes.Success;
                        }
                    // All four submission types share one path and differ only in the payload
                    // built earlier.
                    case SuperChoiceServiceTypes.PreSubmitReport:
                    case SuperChoiceServiceTypes.PreSubmitUpdate:
                    case SuperChoiceServiceTypes.SubmitReport:
                    case SuperChoiceServiceTypes.SubmitUpdate:
                        {
                            // Step 2: Submit AAG Data
                            SubmitPayrollReport(payload, aagc, aagToken);
                            break;
                        }
                    // Queries with MessageId, which the constructor took from the header's
                    // ReceiptId.
                    case SuperChoiceServiceTypes.GetResult:
                        {
                            GetPayrollReportResult(SuperChoiceParams.MessageId, aagc, aagToken);
                            break;
                        }
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                // Records a fixed "Unauthorized" short error with the service type as detail, plus
                // the payload that was to be sent.
                SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, "Unauthorized", $"Service Type {SuperChoiceParams.ServiceType}", payload);
                progLogs.Invoke(ex.ToString());
                return McsExitCodes.UnauthorisedError;
            }
            catch (HttpResponseException ex)
            {
                // When the exception carries no response, nothing is saved and only the log
                // receives the exception.
                if (ex.Response != null)
                    SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, ex.Response.ReasonPhrase, ex.Response.Content.ReadAsStringAsync().Result, payload);
                progLogs.Invoke(ex.ToString());
                return McsExitCodes.UnknownError;
            }
            catch (Exception ex)
            {
                // The detail combines the service type with the full exception text, so stack
                // information is kept on the header.
                SaveExceptionToSbrHeader(SuperChoiceParams.SbrHeaderId, ex.Message, $"Service Type {SuperChoiceParams.ServiceType}\r\n{ex}", payload);
                progLogs.Invoke(ex.ToString());
                return McsExitCodes.UnknownError;
            }

            // Success means the gateway call returned; the lodgement status itself is only stored
            // by SaveResponseToSbrHeader and does not change the exit code.
            return McsExitCodes.Success;

        }

        /// <summary>
        /// Chooses the payload builder by database type, then by pay event type: 0004 and 0004U use
        /// the 0004 builder, and every other value, including UNKNOWN, uses the 0003 builder. Each
        /// builder receives the BMS name, version, vendor, product id and subscription id.
        /// </summary>
        private string GetPayloadFromSbrHeaderId(int headerId, bool isUpdate)
        {
            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                switch (SuperChoiceParams.SbrPayEventType)
                {
                    case SbrPayEventTypes.PAYEVNT0004:
                    case SbrPayEventTypes.PAYEVNT0004U:
                        {
                            var aagCntrl0004 = new AagController0004(ctx);
                            return aagCntrl0004.GetPayEvnt0004BySbrHeaderId(headerId, isUpdate, SuperChoiceParams.BmsName, SuperChoiceParams.BmsVersion, SuperChoiceParams.BmsVendor, SuperChoiceParams.ProductId, SuperChoiceParams.SoftwareSubscriptionId);
                        }
                    default:
                        {
                            var aagCntrl0003 = new AagController0003(ctx);
                            return aagCntrl0003.GetPayEvnt0003BySbrHeaderId(headerId, isUpdate, SuperChoiceParams.BmsName, SuperChoiceParams.BmsVersion, SuperChoiceParams.BmsVendor, SuperChoiceParams.ProductId, SuperChoiceParams.SoftwareSubscriptionId);
                        }
                }
            }
            else
            {
                switch (SuperChoiceParams.SbrPayEventType)
                {
                    case SbrPayEventTypes.PAYEVNT0004:
                    case SbrPayEventTypes.PAYEVNT0004U:
                        {
                            var aagCntrl0004 = new WeAagController0004(weCtx);
                            return aagCntrl0004.GetPayEvnt0004BySbrHeaderId(headerId, isUpdate, SuperChoiceParams.BmsName, SuperChoiceParams.BmsVersion, SuperChoiceParams.BmsVendor, SuperChoiceParams.ProductId, SuperChoiceParams.SoftwareSubscriptionId);
                        }
                    default:
                        {
                            var aagCntrl0003 = new WeAagController0003(weCtx);
                            return aagCntrl0003.GetPayEvnt0003BySbrHeaderId(headerId, isUpdate, SuperChoiceParams.BmsName, SuperChoiceParams.BmsVersion, SuperChoiceParams.BmsVendor, SuperChoiceParams.ProductId, SuperChoiceParams.SoftwareSubscriptionId);
                        }
                }
            }
        }

        /// <summary>
        /// Blocks on the asynchronous lodge call, then stores the outcome on the header.
        /// </summary>
        private void SubmitPayrollReport(string payload, AagConnect aagc, string aagToken)
        {
            // Request HTTPS Submission REST API
            BatchLodgeResult batchLodgeResult = aagc.DoLodge(payload, aagToken).GetAwaiter().GetResult();

            // ErrorMessage fills both the short and the detailed response, and the returned
            // ReceiptId is saved so a later run can resolve to GetResult and query with it.
            SaveResponseToSbrHeader(SuperChoiceParams.SbrHeaderId, batchLodgeResult.Status, batchLodgeResult.ErrorMessage, batchLodgeResult.ErrorMessage, payload, batchLodgeResult.ResponsePayload, batchLodgeResult.ReceiptId);
        }

        /// <summary>
        /// Blocks on the asynchronous result query; payload and receipt are passed as null, since
        /// this request sends neither.
        /// </summary>
        private void GetPayrollReportResult(string requestId, AagConnect aagc, string aagToken)
        {
            BatchLodgeQueryResult batchLodgeQueryResult = aagc.DoQueryResult(requestId, aagToken).GetAwaiter().GetResult();
            SaveResponseToSbrHeader(SuperChoiceParams.SbrHeaderId, batchLodgeQueryResult.Status, batchLodgeQueryResult.ErrorMessage, batchLodgeQueryResult.ErrorMessage, null, batchLodgeQueryResult.ResponsePayload, null);

            // Save response to PayEvent if it exists
            if (batchLodgeQueryResult.BatchLodgeQueryResponse != null)
            {
                // Pay event rows are updated only when the query produced a parsed response body.
                SaveResponseToPayEvent(SuperChoiceParams.SbrHeaderId, batchLodgeQueryResult);
            }
        }

        /// <summary>
        /// Does nothing for header ids of zero or less, such as credential checks; otherwise it
        /// picks the controller by database and pay event type in the same way as the payload
        /// builders.
        /// </summary>
        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payload)
        {
            if (sbrHeaderId > 0)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrPayEventTypes.PAYEVNT0004:
                        case SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var aagCntrl0004 = new AagController0004(ctx);
                                aagCntrl0004.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                        default:
                            {
                                var aagCntrl0003 = new AagController0003(ctx);
                                aagCntrl0003.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                    }
                }
                else
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrPayEventTypes.PAYEVNT0004:
                        case SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var aagCntrl0004 = new WeAagController0004(weCtx);
                                aagCntrl0004.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                        default:
                            {
                                var aagCntrl0003 = new WeAagController0003(weCtx);
                                aagCntrl0003.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Writes only when a header id is set and the response text is non-null, so a result whose
        /// ErrorMessage is null records no status or receipt. Both databases use their 0004
        /// controller here whatever the pay event type.
        /// </summary>
        public void SaveResponseToSbrHeader(int sbrHeaderId, AagEnums.AagPayloadStatus status, string response, string detailedResponse, string payloadJson, string responseJson, string receiptId)
        {
            if (sbrHeaderId > 0 && response != null)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    var aagCntrl0004 = new AagController0004(ctx);
                    aagCntrl0004.SaveResponseToSbrHeader(sbrHeaderId, status, response, detailedResponse, payloadJson, responseJson, receiptId);
                }
                else
                {
                    var aagCntrl0004 = new WeAagController0004(weCtx);
                    aagCntrl0004.SaveResponseToSbrHeader(sbrHeaderId, status, response, detailedResponse, payloadJson, responseJson, receiptId);
                }
            }
        }

        /// <summary>
        /// Repeats the non-null response check, so callers other than GetPayrollReportResult are
        /// covered too, then dispatches by database and pay event type like the other save methods.
        /// </summary>
        public void SaveResponseToPayEvent(int sbrHeaderId, BatchLodgeQueryResult batchLodgeQueryResult)
        {
            if (sbrHeaderId > 0 && batchLodgeQueryResult.BatchLodgeQueryResponse != null)
            {
                if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrPayEventTypes.PAYEVNT0004:
                        case SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var aagCntrl0004 = new AagController0004(ctx);
                                aagCntrl0004.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                        default:
                            {
                                var aagCntrl0003 = new AagController0003(ctx);
                                aagCntrl0003.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                    }
                }
                else
                {
                    switch (SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrPayEventTypes.PAYEVNT0004:
                        case SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var aagCntrl0004 = new WeAagController0004(weCtx);
                                aagCntrl0004.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                        default:
                            {
                                var aagCntrl0003 = new WeAagController0003(weCtx);
                                aagCntrl0003.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                    }
                }
            }
        }
    }
}
