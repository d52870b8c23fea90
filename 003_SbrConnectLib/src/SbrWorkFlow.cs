/*
 * Finds outstanding SBR requests in every configured payroll database and lodges the PAYEVNT ones
 * through LayerSecuritySender, recording each attempt and its outcome.
 * SbrProcessOutstandingRequests picks SbrController for MeridianDbType databases and
 * WeSbrController for all others, then walks every SbrServiceTypes value and every outstanding
 * header of that type. For each header it builds the pay event text with the matching PayEvnt0002
 * controller and marks the header and a new SbrConnection as Processing through setSbrInProgress.
 * It posts them once before sending and once more after the result has been mapped to a status.
 * ATO error responses are turned into a short summary and a JSON detail list by
 * GetBasicResponseFromResponseText and GetErrorJSONFromResponseText. A separate group of helpers
 * builds a TFND0003 model and serializes objects to XML with a fixed set of namespace prefixes.
 */
using ClientServicesConfigLib;
using MeridianConnectLib.Controllers;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.Utils;
using static WebApiViewModels.SbrViewModels.LayerSecuritySender;
using static WebApiViewModels.Utils.SbrEnums;
using MeridianConnectLib;
using WageEasyConnectLib;
using WageEasyConnectLib.Controllers;

namespace SbrConnectLib
{
    /// <summary>
    /// Runs one pass over all outstanding SBR work. Each instance keeps its own log text and its
    /// own progress callback, and it needs clientServicesConfigConfig set before
    /// SbrProcessOutstandingRequests is called.
    /// </summary>
    public class SbrWorkFlow
    {
        /// <summary>
        /// Holds log lines joined with "\n". logReader appends to it, and it is cleared just before
        /// each send, so after a send it holds only the messages from that send onward.
        /// </summary>
        private string allLogs = "";

        private static int CallbackMade;
        private static bool CallbackCancelled;
        private static Exception CallbackError;

        /// <summary>
        /// Optional subscriber for progress text. logReader calls it once for each message when it
        /// is set. Because logReader is also attached to each sender's progLogs, messages raised
        /// inside LayerSecuritySender reach this subscriber too.
        /// </summary>
        public progressLogsHandler progLogs;

        /// <summary>
        /// Supplies the database list, each database's SbrConfig and the application logger.
        /// SbrProcessOutstandingRequests uses it on its first line, so it must be assigned before
        /// that call.
        /// </summary>
        public ClientServicesConfigClass clientServicesConfigConfig { get; set; }

        /// <summary>
        /// Leaves clientServicesConfigConfig null. Callers using this constructor must set the
        /// property before processing requests.
        /// </summary>
        public SbrWorkFlow()
        {

        }

        /// <summary>
        /// Stores the given configuration object itself, so later changes the caller makes to it
        /// are seen by SbrProcessOutstandingRequests.
        /// </summary>
        public SbrWorkFlow(ClientServicesConfigClass ClientServicesConfigConfig)
        {
            this.clientServicesConfigConfig = ClientServicesConfigConfig;
        }

        /// <summary>
        /// Central log sink for this workflow and for the sender. It appends the message and a
        /// newline to allLogs, then forwards the bare message to progLogs if anyone subscribed.
        /// With no subscriber the text is still kept in allLogs.
        /// </summary>
        private void logReader(string log)
        {
            allLogs = allLogs + log + "\n";
            if (progLogs != null)
            {
                progLogs(log);
            }
        }


        /// <summary>
        /// Drives the whole pass. The loop order is database, then service type, then outstanding
        /// header, and each header is handled start to finish before the next one. An exception
        /// thrown while fetching headers or building the pay event text is not caught here, so it
        /// ends the pass for all later headers and databases. Exceptions raised while sending are
        /// caught per header and stored as AtoError.
        /// </summary>
        public void SbrProcessOutstandingRequests()
        {

            clientServicesConfigConfig.LogMessage("Application", MessageEnum.Debug, "Processing SBR requests");
            // Databases are handled one after another in the order DbListArray yields them. A
            // database whose IntegrationTypes does not contain the text of IntegrationTypeEnum.SBR
            // is skipped entirely.
            foreach (ClientServicesConfigLib.DbListTable dbItem in clientServicesConfigConfig.DbListArray)
            {
                if (dbItem.IntegrationTypes.Contains(IntegrationTypeEnum.SBR.ToString()))
                {
                    // Only one of the two controllers is built for a database, chosen by DbType,
                    // and the other stays null. The branch at the DbType test below must use the
                    // same test so that it calls the controller that exists.
                    MeridianConnectLib.Controllers.SbrController sbrController = null;
                    WageEasyConnectLib.Controllers.WeSbrController weSbrController = null;

                    // MeridianDbType needs both the payroll and the common database credentials.
                    // Every DbType other than MeridianDbType falls to the WeSbrController branch,
                    // which receives only the database name.
                    if(dbItem.DbType == DbTypeEnum.MeridianDbType)
                    {
                        sbrController = new MeridianConnectLib.Controllers.SbrController(
                        new MeridianDbContext
                        {
                            PayrollDatabaseName = dbItem.DbName,
                            PayrollServerName = dbItem.DbServerName,
                            PayrollPassword = dbItem.DbPassword,
                            PayrollUserName = dbItem.DbUserName,
                            CommonDatabaseName = dbItem.CommonDbName,
                            CommonUserName = dbItem.CommonDbUserName,
                            CommonPassword = dbItem.CommonDbPassword,
                            CommonServerName = dbItem.CommonDbServerName,
                        });
                    }
                    else
                    {
                        weSbrController = new WageEasyConnectLib.Controllers.WeSbrController(new WageEasyDbContext() { WePayrollDbFullName = dbItem.DbName } );
                    }

                    List<object> outstandingSbrs = new List<object>();
                    if (dbItem.DbType == DbTypeEnum.MeridianDbType)
                    {


                    // Enum.GetValues yields every declared SbrServiceTypes member, so adding a
                    // member to the enum makes this loop query headers for it too. Only
                    // PayEvnt002Submit and PayEvnt002Update lead to a send, though.
                    foreach (SbrServiceTypes sbrServiceType in Enum.GetValues(typeof(SbrServiceTypes)))
                    {
                        List<WebApiViewModels.PayrollViewModels.SbrHeader> outstandingSbrHeaders;

                            // dbItem.SbrConfig.RetrySeconds is passed through to the header query.
                            // How it limits which headers come back is up to the controller.
                            outstandingSbrHeaders = sbrController.GetOutstandingSbrHeader(sbrServiceType.ToString(), dbItem.SbrConfig.RetrySeconds);
                        // Logs the count for every service type, including counts of zero, so each
                        // pass writes one search line per type per database.
                        logReader("Searching in DB " + dbItem.DbDescription + " for outstanding SBR for type " + sbrServiceType.ToString() + ".  Found: " + outstandingSbrHeaders.Count.ToString());

                        foreach (WebApiViewModels.PayrollViewModels.SbrHeader outstandingSbr in outstandingSbrHeaders)
                        {
                            List<SbrConnection> sbrConnections = null;

                            sbrConnections = sbrController.GetSbrConnections(outstandingSbr.idSbrHeader);

                            // No code in this loop assigns lodgerequest. Whether a header is sent
                            // therefore depends only on payEvntSting ending up non-empty.
                            XmlDocument lodgerequest = null;
                            string payEvntSting = "";
                            // Starts as an empty list so that the append loop and CreatePayloads
                            // have a list to work with if the read below does not replace it.
                            List<string> xmlConstruct = new List<string>();

                                // Only the two PAYEVNT service types build a payload. Every other
                                // type leaves payEvntSting empty, so its headers pass the gate
                                // below unchanged: no attempt is counted and nothing is posted.
                                switch (sbrServiceType)
                            {
                                case SbrServiceTypes.PayEvnt002Submit:
                                case SbrServiceTypes.PayEvnt002Update:

                                        logReader("Generating PAYEVNT0002 data for record: " + outstandingSbr.SbrDocumentId.ToString());

                                        // Built on the same MeridianDbContext as sbrController.
                                        // The finally block disposes it even if reading the pay
                                        // event throws, and that exception then propagates out of
                                        // SbrProcessOutstandingRequests.
                                        PayEvnt0002Controller payEvntController = new PayEvnt0002Controller(sbrController.MeridianDbContext);
                                        try
                                        {
                                            // The header's SbrDocumentId picks the pay event to
                                            // read. The out values are the main pay event text and
                                            // a list of further XML parts, which are later
                                            // appended to the stored request and handed to
                                            // CreatePayloads as the PAYEVNTEMP content.
                                            payEvntController.ReadPayEvntFromPayEventId(outstandingSbr.SbrDocumentId, out payEvntSting, out xmlConstruct);

                                        }
                                        finally
                                        {
                                            payEvntController.Dispose();
                                        }
                                    break;
                                default:
                                    break;
                            }

                            // A header moves past this point only when a payload was built.
                            // Otherwise it is left exactly as it was read, to be found again on a
                            // later pass.
                            if (lodgerequest != null || !String.IsNullOrEmpty(payEvntSting))
                            {
                                // Reads the DescriptionAttribute on the enum member by reflection.
                                // Each SbrServiceTypes member that reaches here must carry one, or
                                // attributes[0] throws and ends the pass.
                                Type type = typeof(SbrEnums.SbrServiceTypes);
                                MemberInfo[] memInfo = type.GetMember(sbrServiceType.ToString());
                                object[] attributes = memInfo[0].GetCustomAttributes(typeof(DescriptionAttribute), false);

                                string description = ((DescriptionAttribute)attributes[0]).Description;

                                SbrConnection sbrConnection = new SbrConnection();
                                    // Must run before the first post. It marks the header
                                    // Processing, adds one to AttemptCount and stamps the
                                    // connection with that attempt number, so the stored record
                                    // shows the attempt before any network traffic happens.
                                    setSbrInProgress(outstandingSbr, sbrConnection);

                                // The stored request text is the main pay event followed by each
                                // extra part, with a blank line before each part. Example:
                                // payEvntSting "A" with parts ["B", "C"] is stored as
                                // "A\n\nB\n\nC".
                                if (lodgerequest != null) sbrConnection.XbrlRequest = lodgerequest.OuterXml;
                                else if (!String.IsNullOrEmpty(payEvntSting))
                                {
                                    sbrConnection.XbrlRequest = payEvntSting;
                                    if (xmlConstruct!=null && xmlConstruct.Count > 0)
                                    {
                                        foreach (string part in xmlConstruct)
                                        {
                                            sbrConnection.XbrlRequest += "\n\n" + part;
                                        }
                                    }

                                }

                                    // First post. It persists the Processing state, the
                                    // incremented AttemptCount and the request text before the
                                    // send, so an attempt is on record even if the send never
                                    // returns a result.
                                    sbrController.PostSbrConnection(outstandingSbr, sbrConnection);

                                // Any exception in this block, including one from the response
                                // parsing helpers, is caught below and recorded as AtoError.
                                // AtoError is not a retryable status, so such a header is not put
                                // up for retry.
                                try
                                {
                                    switch (sbrServiceType)
                                    {
                                        case SbrServiceTypes.PayEvnt002Submit:
                                        case SbrServiceTypes.PayEvnt002Update:

                                            LayerSecuritySender sender = new LayerSecuritySender();

                                            // Service Parameters
                                            PayEventParams serviceParams = null;
                                            // Parse errors in ServiceParameters are swallowed. If
                                            // parsing fails or yields null, serviceParams stays
                                            // null, the first property write in
                                            // retrieveBmsInfoFromDB throws, and the outer catch
                                            // records it as "Error in sending: ...".
                                            try
                                            {
                                                serviceParams = JsonConvert.DeserializeObject<PayEventParams>(outstandingSbr.ServiceParameters);
                                            }
                                            catch (Exception)
                                            {

                                            }

                                            // Cleared so that allLogs holds only the messages from
                                            // this send onward.
                                            allLogs = "";
                                            // Routes the sender's own progress messages through
                                            // logReader, so they are added to allLogs and passed
                                            // on to progLogs together with this workflow's
                                            // messages.
                                            sender.progLogs += new progressLogsHandler(logReader);

                                            // The document id is converted to int once. The same
                                            // number names the per-event working subfolder,
                                            // identifies the payloads, and is used for employee
                                            // lookups when an error response is parsed.
                                            int payEventId = Convert.ToInt32(outstandingSbr.SbrDocumentId);

                                            logReader("Sending message to ATO");
                                            // Overwrites the BMS identity, retry settings, working
                                            // directory, key store XML and, for the PAYEVNT types,
                                            // the ebMS3 service, action and type. The JSON only
                                            // supplies the values this call does not set, such as
                                            // AusKeyId and AusKeyPassword.
                                            retrieveBmsInfoFromDB(sbrServiceType, ref serviceParams);
                                            // The sender is set up in this order: working
                                            // directory, key, payload metadata, then payload
                                            // creation, and only then SendPayload.
                                            sender.InitialiseWorkingDirectory(serviceParams.workingDirectory, payEventId.ToString());
                                            sender.InitialiseAusKey(serviceParams.AusKeyXml, serviceParams.AusKeyId, serviceParams.AusKeyPassword);
                                            sender.InitialisePayloadInformation(serviceParams.BmsId, serviceParams.BmsVendor, serviceParams.BmsName, serviceParams.BmsVersion, serviceParams.Ebms3ServiceName, serviceParams.Ebms3Action, serviceParams.Ebms3Type, serviceParams.RetrySeconds, serviceParams.RetryCount);
                                            sender.CreatePayloads(payEventId.ToString(), "PAYEVNT", payEvntSting, "PAYEVNTEMP",xmlConstruct);
                                            // The integer result is mapped as follows: 0 means
                                            // Success; 17 means the response text holds an ATO
                                            // error event; 7 is reported as a network problem.
                                            // Every other non-zero value is reported as an ATO
                                            // connection problem. Both 7 and the other values
                                            // count as ConnectionFailed and so can be retried.
                                            int res = sender.SendPayload();
                                            if (res == 0)
                                            {
                                                sbrConnection.ConnectionStatus = (int)SbrStatusEnum.Success;
                                            }
                                            else if (res == 17)
                                            {
                                                sbrConnection.ConnectionStatus = (int)SbrStatusEnum.AtoError;
                                                // For result 17 the response text is parsed twice:
                                                // once into a short count summary kept in Response,
                                                // and once into a JSON list of error items kept in
                                                // DetailedResponse. The Meridian context is passed
                                                // so that employee numbers in the errors can be
                                                // turned into names.
                                                sbrConnection.Response = GetBasicResponseFromResponseText(sender.ResponseString,payEventId);
                                                sbrConnection.DetailedResponse = GetErrorJSONFromResponseText(sender.ResponseString, sbrController.MeridianDbContext, null,payEventId);
                                                logReader("Error: " + sbrConnection.Response);
                                            }
                                            else
                                            {
                                                // Only ConnectionFailed results take part in the
                                                // retry decision below. Response holds a fixed text
                                                // that says which kind of connection failure
                                                // happened.
                                                sbrConnection.ConnectionStatus = (int)SbrStatusEnum.ConnectionFailed;
                                                if (res == 7)
                                                    sbrConnection.Response = "Network Connection issue";
                                                else
                                                    sbrConnection.Response = "ATO Connection issue";
                                            }

                                            break;
                                        default:
                                            break;
                                    }

                                }
                                catch (Exception ex)
                                {
                                    // Turns any failure during setup, sending or response parsing
                                    // into a non-retryable AtoError and keeps the exception
                                    // message as the response text.
                                    sbrConnection.ConnectionStatus = (int)SbrStatusEnum.AtoError;
                                    sbrConnection.Response = "Error in sending: " + ex.Message;
                                }

                                // Sets the header's final status from the connection's status.
                                // AttemptCount already includes this attempt, so with MaxRetries 3
                                // the third failed connection (AttemptCount 3) gives
                                // ConnectFailedTooManyRetries, while the second (AttemptCount 2)
                                // gives ConnectionFailedRetryable.
                                if (sbrConnection.ConnectionStatus == (int)SbrStatusEnum.ConnectionFailed)
                                {
                                    if (outstandingSbr.AttemptCount >= dbItem.SbrConfig.MaxRetries)
                                    {
                                        outstandingSbr.Status = (int)SbrStatusEnum.ConnectFailedTooManyRetries;
                                        outstandingSbr.Response = "Too many connection attempts: " + sbrConnection.Response;
                                    }
                                    else
                                    {
                                        outstandingSbr.Status = (int)SbrStatusEnum.ConnectionFailedRetryable;
                                        outstandingSbr.Response = sbrConnection.Response;
                                    }
                                }
                                else if (sbrConnection.ConnectionStatus == (int)SbrStatusEnum.AtoError)
                                    outstandingSbr.Status = (int)SbrStatusEnum.AtoError;
                                else if (sbrConnection.ConnectionStatus == (int)SbrStatusEnum.Success)
                                    outstandingSbr.Status = (int)SbrStatusEnum.Success;

                                // For every status other than ConnectionFailed, the header's
                                // Response is replaced by the connection's Response. On Success
                                // the code never sets the connection's Response, so this copies
                                // whatever the new SbrConnection holds.
                                if (sbrConnection.ConnectionStatus != (int)SbrStatusEnum.ConnectionFailed)
                                    outstandingSbr.Response = sbrConnection.Response;
                                // Copied whatever the status, so a later attempt replaces any
                                // error detail left by an earlier attempt.
                                outstandingSbr.DetailedResponse = sbrConnection.DetailedResponse;
                                // Set after setSbrInProgress also stamped the header, so the
                                // header's StatusDate shows when the result was recorded, not when
                                // the attempt began.
                                outstandingSbr.StatusDate = DateTime.Now;

                                // Second post. It writes the final header status, the response
                                // fields and the connection result for this attempt.
                                sbrController.PostSbrConnection(outstandingSbr, sbrConnection);

                            }
                        }

                    }

                    }
                    else
                    {
                        // Branch for every DbType other than MeridianDbType. It follows the same
                        // steps as the branch above, but it takes the pay event id from the
                        // header's first SbrDocumentLink instead of the header's own
                        // SbrDocumentId.
                        foreach (SbrServiceTypes sbrServiceType in Enum.GetValues(typeof(SbrServiceTypes)))
                        {
                            var outstandingSbrHeaders = weSbrController.GetOutstandingSbrHeader(sbrServiceType.ToString(), dbItem.SbrConfig.RetrySeconds);
                            logReader("Searching in DB " + dbItem.DbDescription + " for outstanding SBR for type " + sbrServiceType.ToString() + ".  Found: " + outstandingSbrHeaders.Count.ToString());

                            foreach (WebApiViewModels.PayrollViewModels.SbrHeader outstandingSbr in outstandingSbrHeaders)
                            {
                                List<SbrDocumentLink> outstandingDocLinks = null;
                                List<SbrConnection> sbrConnections = null;

                                // Only the first link is used later. A header with no links gets
                                // no payload, so it is skipped unchanged, just like headers of
                                // service types that are not PAYEVNT.
                                outstandingDocLinks = weSbrController.GetSbrDocumentLinks(outstandingSbr.idSbrHeader);
                                sbrConnections = weSbrController.GetSbrConnections(outstandingSbr.idSbrHeader);

                                XmlDocument lodgerequest = null;
                                string payEvntSting = "";
                                List<string> xmlConstruct = new List<string>();

                                switch (sbrServiceType)
                                {
                                    case SbrServiceTypes.PayEvnt002Submit:
                                    case SbrServiceTypes.PayEvnt002Update:

                                        // This guard is what makes the later reads of
                                        // outstandingDocLinks[0] safe: payEvntSting can only
                                        // become non-empty inside this block, and the send that
                                        // reads the first link again only runs when payEvntSting
                                        // is non-empty.
                                        if (outstandingDocLinks.Count > 0)
                                        {
                                        logReader("Generating PAYEVNT0002 data for record: " + outstandingDocLinks[0].SbrDocumentId.ToString());
                                        if (dbItem.DbType == DbTypeEnum.MeridianDbType)
                                        {
                                            PayEvnt0002Controller payEvntController = new PayEvnt0002Controller(sbrController.MeridianDbContext);
                                            try
                                            {
                                                payEvntController.ReadPayEvntFromPayEventId(outstandingDocLinks[0].SbrDocumentId, out payEvntSting, out xmlConstruct);

                                            }
                                            finally
                                            {
                                                payEvntController.Dispose();
                                            }
                                        }
                                        else
                                        {
                                            // Reads the pay event through the WageEasyDbContext
                                            // held by weSbrController. The finally block disposes
                                            // the controller even when the read throws, and that
                                            // exception ends the pass.
                                            WePayEvnt0002Controller payEvntController = new WePayEvnt0002Controller(weSbrController.wageEasyDbContext);
                                            try
                                            {
                                                payEvntController.ReadPayEvntFromPayEventId(outstandingDocLinks[0].SbrDocumentId, out payEvntSting, out xmlConstruct);

                                            }
                                            finally
                                            {
                                                payEvntController.Dispose();
                                            }
                                        }
                                        }
                                        break;
                                    default:
                                        break;
                                }

                                // Same gate as in the MeridianDbType branch: only a built payload
                                // leads to an attempt and the two posts.
                                if (lodgerequest != null || !String.IsNullOrEmpty(payEvntSting))
                                {
                                    Type type = typeof(SbrEnums.SbrServiceTypes);
                                    MemberInfo[] memInfo = type.GetMember(sbrServiceType.ToString());
                                    object[] attributes = memInfo[0].GetCustomAttributes(typeof(DescriptionAttribute), false);

                                    string description = ((DescriptionAttribute)attributes[0]).Description;

                                    SbrConnection sbrConnection = new SbrConnection();
                                    // Marks the header Processing and counts this attempt before
                                    // the first post, as in the branch above.
                                    setSbrInProgress(outstandingSbr, sbrConnection);

                                    // Builds the stored request text the same way as above: the
                                    // main text plus each extra part, each part after a blank
                                    // line.
                                    if (lodgerequest != null) sbrConnection.XbrlRequest = lodgerequest.OuterXml;
                                    else if (!String.IsNullOrEmpty(payEvntSting))
                                    {
                                        sbrConnection.XbrlRequest = payEvntSting;
                                        if (xmlConstruct != null && xmlConstruct.Count > 0)
                                        {
                                            foreach (string part in xmlConstruct)
                                            {
                                                sbrConnection.XbrlRequest += "\n\n" + part;
                                            }
                                        }

                                    }

                                    // First post through WeSbrController, so the attempt is on
                                    // record before the send.
                                    weSbrController.PostSbrConnection(outstandingSbr, sbrConnection);

                                    try
                                    {
                                        switch (sbrServiceType)
                                        {
                                            case SbrServiceTypes.PayEvnt002Submit:
                                            case SbrServiceTypes.PayEvnt002Update:

                                                LayerSecuritySender sender = new LayerSecuritySender();

                                                // Service Parameters
                                                PayEventParams serviceParams = null;
                                                try
                                                {
                                                    // As above, a parse failure leaves serviceParams
                                                    // null, and the resulting exception in
                                                    // retrieveBmsInfoFromDB is recorded as AtoError by
                                                    // the catch below.
                                                    serviceParams = JsonConvert.DeserializeObject<PayEventParams>(outstandingSbr.ServiceParameters);
                                                }
                                                catch (Exception)
                                                {

                                                }

                                                allLogs = "";
                                                sender.progLogs += new progressLogsHandler(logReader);

                                                // The id comes from the first document link,
                                                // matching the id the pay event text was read from.
                                                int payEventId = Convert.ToInt32(outstandingDocLinks[0].SbrDocumentId);

                                                logReader("Sending message to ATO");
                                                retrieveBmsInfoFromDB(sbrServiceType, ref serviceParams);
                                                sender.InitialiseWorkingDirectory(serviceParams.workingDirectory, payEventId.ToString());
                                                sender.InitialiseAusKey(serviceParams.AusKeyXml, serviceParams.AusKeyId, serviceParams.AusKeyPassword);
                                                sender.InitialisePayloadInformation(serviceParams.BmsId, serviceParams.BmsVendor, serviceParams.BmsName, serviceParams.BmsVersion, serviceParams.Ebms3ServiceName, serviceParams.Ebms3Action, serviceParams.Ebms3Type, serviceParams.RetrySeconds, serviceParams.RetryCount);
                                                sender.CreatePayloads(payEventId.ToString(), "PAYEVNT", payEvntSting, "PAYEVNTEMP", xmlConstruct);
                                                // Result codes are mapped exactly as in the
                                                // MeridianDbType branch: 0 Success, 17 AtoError with
                                                // parsed detail, 7 network issue, any other value
                                                // ATO connection issue.
                                                int res = sender.SendPayload();
                                                if (res == 0)
                                                {
                                                    sbrConnection.ConnectionStatus = (int)SbrStatusEnum.Success;
                                                }
                                                else if (res == 17)
                                                {
                                                    sbrConnection.ConnectionStatus = (int)SbrStatusEnum.AtoError;
                                                    sbrConnection.Response = GetBasicResponseFromResponseText(sender.ResponseString, payEventId);
                                                    // Passes null for the Meridian context and the
                                                    // WageEasy context instead, so
                                                    // GetErrorJSONFromResponseText looks up employees
                                                    // through WePayEvnt0002EmpController.
                                                    sbrConnection.DetailedResponse = GetErrorJSONFromResponseText(sender.ResponseString, null, weSbrController.wageEasyDbContext, payEventId);
                                                    logReader("Error: " + sbrConnection.Response);
                                                }
                                                else
                                                {
                                                    sbrConnection.ConnectionStatus = (int)SbrStatusEnum.ConnectionFailed;
                                                    if (res == 7)
                                                        sbrConnection.Response = "Network Connection issue";
                                                    else
                                                        sbrConnection.Response = "ATO Connection issue";
                                                }

                                                break;
                                            default:
                                                break;
                                        }

                                    }
                                    catch (Exception ex)
                                    {
                                        // Any exception while sending is recorded as non-retryable
                                        // AtoError, the same as in the other branch.
                                        sbrConnection.ConnectionStatus = (int)SbrStatusEnum.AtoError;
                                        sbrConnection.Response = "Error in sending: " + ex.Message;
                                    }

                                    // Same status mapping as above. AttemptCount at or above
                                    // MaxRetries makes a connection failure final. Below that it
                                    // stays retryable.
                                    if (sbrConnection.ConnectionStatus == (int)SbrStatusEnum.ConnectionFailed)
                                    {
                                        if (outstandingSbr.AttemptCount >= dbItem.SbrConfig.MaxRetries)
                                        {
                                            outstandingSbr.Status = (int)SbrStatusEnum.ConnectFailedTooManyRetries;
                                            outstandingSbr.Response = "Too many connection attempts: " + sbrConnection.Response;
                                        }
                                        else
                                        {
                                            outstandingSbr.Status = (int)SbrStatusEnum.ConnectionFailedRetryable;
                                            outstandingSbr.Response = sbrConnection.Response;
                                        }
                                    }
                                    else if (sbrConnection.ConnectionStatus == (int)SbrStatusEnum.AtoError)
                                        outstandingSbr.Status = (int)SbrStatusEnum.AtoError;
                                    else if (sbrConnection.ConnectionStatus == (int)SbrStatusEnum.Success)
                                        outstandingSbr.Status = (int)SbrStatusEnum.Success;

                                    if (sbrConnection.ConnectionStatus != (int)SbrStatusEnum.ConnectionFailed)
                                        outstandingSbr.Response = sbrConnection.Response;
                                    outstandingSbr.DetailedResponse = sbrConnection.DetailedResponse;
                                    outstandingSbr.StatusDate = DateTime.Now;

                                    // Second post, which saves the final state of the header and
                                    // of this attempt's connection.
                                    weSbrController.PostSbrConnection(outstandingSbr, sbrConnection);

                                }
                            }

                        }
                    }
                    

                }
            }
        }

        /// <summary>
        /// Fills serviceParams with fixed values: the BMS identity, 4 retries 25 seconds apart, a
        /// working directory under the machine's CommonDocuments folder, and the key store XML read
        /// from ebms3\KeyStore_ebms3.xml under the application base directory. File.ReadAllText
        /// throws if that file is missing, and the caller records that as AtoError. serviceParams
        /// must be non-null on entry.
        /// </summary>
        private void retrieveBmsInfoFromDB(WebApiViewModels.Utils.SbrEnums.SbrServiceTypes serviceType, ref WebApiViewModels.SbrViewModels.PayEventParams serviceParams)
        {

            serviceParams.BmsId = "YOUR_BMS_ID";
            serviceParams.BmsVendor = "Example Payroll Software Pty Ltd";
            serviceParams.BmsName = "Example Payroll ebMS3 Client";
            serviceParams.BmsVersion = "0.1";
            serviceParams.RetryCount = 4;
            serviceParams.RetrySeconds = 25;

            serviceParams.workingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) + "\\Galnomex\\";

            serviceParams.AusKeyXml = File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "ebms3\\KeyStore_ebms3.xml");

            // Only the two PAYEVNT types get ebMS3 routing values. For any other type the three
            // ebMS3 fields keep whatever the JSON supplied.
            if (serviceType == WebApiViewModels.Utils.SbrEnums.SbrServiceTypes.PayEvnt002Submit || serviceType == WebApiViewModels.Utils.SbrEnums.SbrServiceTypes.PayEvnt002Update)
            {
                serviceParams.Ebms3ServiceName = "http://sbr.gov.au/ato/payevnt/2017";
                // Submit maps to "Submit.002.00". Every other value that gets here, which can only
                // be PayEvnt002Update, maps to "Update.002.00".
                serviceParams.Ebms3Action = serviceType == WebApiViewModels.Utils.SbrEnums.SbrServiceTypes.PayEvnt002Submit ? "Submit.002.00" : "Update.002.00";
                serviceParams.Ebms3Type = "bulk";
            }

        }

        /// <summary>
        /// Returns the contents of the same key store file that retrieveBmsInfoFromDB reads.
        /// PayrollCompany does not affect the result.
        /// </summary>
        private string getAusKeyXMLFromDB(int PayrollCompany)
        {
            return File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "ebms3\\KeyStore_ebms3.xml");
        }

        /// <summary>
        /// Builds a one-line summary of an ATO error response. The text is deserialized as an
        /// Event, and each event item is counted by its first location: identifier "1" counts as a
        /// pay event error, anything else as an employee error. Example: items located at "1", "4"
        /// and "7" give "1 error(s) in Pay Event. 2 error(s) in Employees". With no items it
        /// returns an empty string.
        /// </summary>
        private string GetBasicResponseFromResponseText(string ResponseText, int payEvntId)
        {
            // An exactly empty response gets a fixed message instead of a parse attempt.
            if (ResponseText == "")
                return "No error text found";

            var xs1 = new XmlSerializer(typeof(WebApiViewModels.SbrViewModels.Event));
            WebApiViewModels.SbrViewModels.Event eventDetails;
            using (TextReader reader = new StringReader(ResponseText))
            {
                // XmlSerializer throws InvalidOperationException if the text does not match the
                // Event shape. The send's catch then turns that into an AtoError with the
                // exception message.
                eventDetails = (WebApiViewModels.SbrViewModels.Event)xs1.Deserialize(reader);
            }


            int personErrors = 0;
            int payEventErrors = 0;

            foreach (WebApiViewModels.SbrViewModels.EventEventItemsEventItem eventItem in eventDetails.EventItems)
            {
                // Every event item must have at least one entry in Locations, because only
                // Locations[0] is checked.
                if (eventItem.Locations[0].LocationInstanceIdentifier == "1")
                    payEventErrors++;
                else
                {
                    personErrors++;
                }

            }


            string retVal = "";
            // Each part is added only when its count is above zero. The pay event part ends with a
            // space so that it reads correctly when the employee part follows.
            if (payEventErrors > 0)
                retVal += String.Format("{0} error(s) in Pay Event. ", payEventErrors);

            if (personErrors > 0)
                retVal += String.Format("{0} error(s) in Employees", personErrors);

            return retVal;
        }

        /// <summary>
        /// Turns an ATO error response into a JSON array of its event items, with each location
        /// rewritten for display. Identifier "1" becomes "PayEvent". Any other identifier is parsed
        /// as an int and looked up for that pay event through the Meridian context if given, else
        /// the WageEasy context. If neither is given it throws. Each item's path text is also
        /// cleaned by StripErrorMessage.
        /// </summary>
        private string GetErrorJSONFromResponseText(string ResponseText, MeridianDbContext context,WageEasyDbContext weContext, int payEvntId)
        {

            // Same empty-text shortcut as in the summary helper, so DetailedResponse then holds
            // this fixed text and not JSON.
            if (ResponseText == "")
                return "No error text found";


            var xs1 = new XmlSerializer(typeof(WebApiViewModels.SbrViewModels.Event));
            WebApiViewModels.SbrViewModels.Event eventDetails;
            using (TextReader reader = new StringReader(ResponseText))
            {
                eventDetails = (WebApiViewModels.SbrViewModels.Event)xs1.Deserialize(reader);
            }


            // The items are changed in place on the deserialized Event, and those same objects are
            // then serialized, so every rewrite below ends up in the JSON.
            foreach (WebApiViewModels.SbrViewModels.EventEventItemsEventItem eventItem in eventDetails.EventItems)
            {
                if (eventItem.Locations[0].LocationInstanceIdentifier == "1")
                    eventItem.Locations[0].LocationInstanceIdentifier = "PayEvent";
                else
                {
                    // The Meridian context takes priority when both contexts are supplied. The
                    // shown callers pass exactly one of the two.
                    if (context != null)
                    {
                        // A new employee controller is created and disposed for each non-pay-event
                        // error item, so a response with many employee errors opens one controller
                        // per item.
                        MeridianConnectLib.Controllers.PayEvnt0002EmpController Payrcontrol = new MeridianConnectLib.Controllers.PayEvnt0002EmpController(context);
                        try
                        {
                            // Convert.ToInt32 throws on a non-numeric identifier. That ends the
                            // parse, and the send's catch records it as AtoError.
                            WebApiViewModels.SbrViewModels.PayEvnt0002EmpView payEvnt0002EmpDetails = Payrcontrol.GetPayEvnt0002EmpByLocation(payEvntId, System.Convert.ToInt32(eventItem.Locations[0].LocationInstanceIdentifier));
                            // A found employee is shown as "Employee (payroll id) family name,
                            // first name". An id with no match keeps the raw number after
                            // "Employee Unknown - File Id - ".
                            if (payEvnt0002EmpDetails != null)
                                eventItem.Locations[0].LocationInstanceIdentifier = "Employee (" + payEvnt0002EmpDetails.PayeePayrollID + ") " + payEvnt0002EmpDetails.PayeeFamilyName + ", " + payEvnt0002EmpDetails.PayeeFirstName;
                            else
                                eventItem.Locations[0].LocationInstanceIdentifier = "Employee Unknown - File Id - " + eventItem.Locations[0].LocationInstanceIdentifier;

                        }
                        finally
                        {
                            Payrcontrol.Dispose();
                            Payrcontrol = null;
                        }
                    }
                    else if (weContext != null)
                    {
                        WageEasyConnectLib.Controllers.WePayEvnt0002EmpController Payrcontrol = new WageEasyConnectLib.Controllers.WePayEvnt0002EmpController(weContext);
                        try
                        {
                            WebApiViewModels.SbrViewModels.PayEvnt0002EmpView payEvnt0002EmpDetails = Payrcontrol.GetWePayEvnt0002EmpByLocation(payEvntId, System.Convert.ToInt32(eventItem.Locations[0].LocationInstanceIdentifier));
                            if (payEvnt0002EmpDetails != null)
                                eventItem.Locations[0].LocationInstanceIdentifier = "Employee (" + payEvnt0002EmpDetails.PayeePayrollID + ") " + payEvnt0002EmpDetails.PayeeFamilyName + ", " + payEvnt0002EmpDetails.PayeeFirstName;
                            else
                                eventItem.Locations[0].LocationInstanceIdentifier = "Employee Unknown - File Id - " + eventItem.Locations[0].LocationInstanceIdentifier;

                        }
                        finally
                        {
                            Payrcontrol.Dispose();
                            Payrcontrol = null;
                        }
                    }
                    else
                        throw new Exception("No DB context setup");

                }

                // A null path is left as it is. StripErrorMessage would otherwise throw on the
                // Length check.
                if (eventItem.Locations[0].LocationPathText != null)
                {
                    eventItem.Locations[0].LocationPathText = StripErrorMessage(eventItem.Locations[0].LocationPathText);

                }

            }


            // Serializes only the EventItems collection, so the stored JSON is an array and not
            // the full Event object.
            string retVal = Newtonsoft.Json.JsonConvert.SerializeObject(eventDetails.EventItems);


            return retVal;

        }

        /// <summary>
        /// Shortens an error path for display. Paths of four characters or fewer become empty.
        /// Otherwise the leading "/tns:PAYEVNTEMP/tns:" is removed, each remaining "/tns:" becomes
        /// " &gt; ", and camel case is split. Example: "/tns:PAYEVNTEMP/tns:Payee/tns:EmailAddress"
        /// becomes "Payee &gt; EmailAddress", which becomes "Payee &gt; Email Address".
        /// </summary>
        private string StripErrorMessage(string fullError)
        {
            if (fullError.Length > 4)
            {
                // Replace removes every occurrence, not only a leading one. It must run before the
                // general "/tns:" replacement, or the prefix would turn into a " > PAYEVNTEMP > "
                // segment.
                fullError = fullError.Replace("/tns:PAYEVNTEMP/tns:", "");
                fullError = AddSpacesToSentence(fullError.Replace("/tns:", " > "), true);
                return fullError;
            }

            return "";

        }

        /// <summary>
        /// Inserts a space before an uppercase letter when the character before it is neither a
        /// space nor uppercase. With preserveAcronyms it also splits before the last capital of a
        /// run when the next character exists and is not uppercase. Example: "PayeePayrollID"
        /// becomes "Payee Payroll ID", and "XMLFile" becomes "XML File". Null or whitespace-only
        /// input returns an empty string.
        /// </summary>
        private String AddSpacesToSentence(string text, bool preserveAcronyms)
        {
            if (string.IsNullOrWhiteSpace(text))
                return string.Empty;
            // Capacity is twice the input length, which is enough room if a space were added
            // before every character after the first.
            System.Text.StringBuilder newText = new System.Text.StringBuilder(text.Length * 2);
            // The first character is copied unchanged because no space is ever inserted before it,
            // and the loop starts at index 1 so that text[i - 1] always exists.
            newText.Append(text[0]);
            for (int i = 1; i < text.Length; i++)
            {
                // The i < text.Length - 1 check guards the text[i + 1] read, so a trailing capital
                // never gets the acronym split.
                if (char.IsUpper(text[i]))
                    if ((text[i - 1] != ' ' && !char.IsUpper(text[i - 1])) ||
                        (preserveAcronyms && char.IsUpper(text[i - 1]) &&
                         i < text.Length - 1 && !char.IsUpper(text[i + 1])))
                        newText.Append(' ');
                newText.Append(text[i]);
            }
            return newText.ToString();
        }

        /// <summary>
        /// Serializes obj as type into an XmlDocument, using the prefixes from getNamespaces.
        /// </summary>
        private XmlDocument serialiseToXml(object obj, Type type)
        {
            XmlDocument doc = new XmlDocument();
            XmlSerializer xmlserializer = new XmlSerializer(type);

            using (MemoryStream stream = new MemoryStream())
            {
                XmlSerializerNamespaces ns = getNamespaces(type);
                xmlserializer.Serialize(stream, obj, ns);
                stream.Flush();
                // The stream must be rewound because XmlDocument.Load reads from the current
                // position. Without the Seek it would start at the end and find no root element.
                stream.Seek(0, SeekOrigin.Begin);
                doc.Load(stream);
            }

            return doc;
        }

        /// <summary>
        /// Gives the serializer prefix-to-URI pairs so TFND0003 output uses these exact prefixes.
        /// Any other type gets an empty namespace set. Each prefix must be added only once per
        /// call.
        /// </summary>
        private XmlSerializerNamespaces getNamespaces(Type type)
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();

            if (type == typeof(WebApiViewModels.ATO.Tfnd.TFND0003))
            {
                ns.Add("edte.02.02", "http://sbr.gov.au/icls/ed/edte/edte.02.02.data");
                ns.Add("tfnd.0003.lodge.req.02.00", "http://sbr.gov.au/rprt/ato/tfnd/tfnd.0003.lodge.request.02.00.report");
                ns.Add("orgname1.02.00", "http://sbr.gov.au/comnmdle/comnmdle.organisationname1.02.00.module");
                ns.Add("declaration1.02.01", "http://sbr.gov.au/comnmdle/comnmdle.declaration1.02.01.module");
                ns.Add("fax1.02.00", "http://sbr.gov.au/comnmdle/comnmdle.electroniccontactfacsimile1.02.00.module");
                ns.Add("ref", "http://www.xbrl.org/2006/ref");
                ns.Add("xbrldt", "http://xbrl.org/2005/xbrldt");
                ns.Add("pylk.02.00", "http://sbr.gov.au/icls/py/pylk/pylk.02.00.data");
                ns.Add("dtyp.02.00", "http://sbr.gov.au/fdtn/sbr.02.00.dtyp");
                ns.Add("prsnunstrcnm1.02.01", "http://sbr.gov.au/comnmdle/comnmdle.personunstructuredname1.02.01.module");
                ns.Add("pyin.02.00", "http://sbr.gov.au/icls/py/pyin/pyin.02.00.data");
                ns.Add("pyin.02.03", "http://sbr.gov.au/icls/py/pyin/pyin.02.03.data");
                ns.Add("email1.02.00", "http://sbr.gov.au/comnmdle/comnmdle.electroniccontactelectronicmail1.02.00.module");
                ns.Add("tfnd.0003.02.00.prv", "http://sbr.gov.au/rprt/ato/tfnd/tfnd.0003.private.02.00.module");
                ns.Add("pyid.02.00", "http://sbr.gov.au/icls/py/pyid/pyid.02.00.data");
                ns.Add("pyid.02.05", "http://sbr.gov.au/icls/py/pyid/pyid.02.05.data");
                ns.Add("RprtPyType.02.12", "http://sbr.gov.au/dims/RprtPyType.02.12.dims");
                ns.Add("lrla.02.00", "http://sbr.gov.au/icls/lr/lrla/lrla.02.00.data");
                ns.Add("link", "http://www.xbrl.org/2003/linkbase");
                ns.Add("address1.02.02", "http://sbr.gov.au/comnmdle/comnmdle.addressdetails1.02.02.module");
                ns.Add("xlink", "http://www.w3.org/1999/xlink");
                ns.Add("phone1.02.00", "http://sbr.gov.au/comnmdle/comnmdle.electroniccontacttelephone1.02.00.module");
                ns.Add("iso4217", "http://www.xbrl.org/2003/iso4217");
                ns.Add("pyde.02.00", "http://sbr.gov.au/icls/py/pyde/pyde.02.00.data");
                ns.Add("pyde.02.05", "http://sbr.gov.au/icls/py/pyde/pyde.02.05.data");
                ns.Add("pyde.02.08", "http://sbr.gov.au/icls/py/pyde/pyde.02.08.data");
                ns.Add("pyde.02.25", "http://sbr.gov.au/icls/py/pyde/pyde.02.25.data");
                ns.Add("tech_01.02", "http://sbr.gov.au/fdtn/sbr.01.02.tech");
                ns.Add("xbrldi", "http://xbrl.org/2006/xbrldi");
                ns.Add("prsnstrcnm2.02.00", "http://sbr.gov.au/comnmdle/comnmdle.personstructuredname2.02.00.module");
                ns.Add("edte.02.00", "http://sbr.gov.au/icls/ed/edte/edte.02.00.data");
                ns.Add("edte.02.01", "http://sbr.gov.au/icls/ed/edte/edte.02.01.data");
                ns.Add("edte.02.03", "http://sbr.gov.au/icls/ed/edte/edte.02.03.data");
                ns.Add("xbrli", "http://www.xbrl.org/2003/instance");
                ns.Add("gfati.02.00", "http://sbr.gov.au/icls/gfa/gfati/gfati.02.00.data");
                ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
                ns.Add("pyde.02.01", "http://sbr.gov.au/icls/py/pyde/pyde.02.01.data");
                ns.Add("OpenCloseBalance.02.00", "http://sbr.gov.au/dims/OpenCloseBalance.02.00.dims");
            }

            return ns;
        }

        /// <summary>
        /// Marks an attempt as started on both objects in place. The header becomes Processing with
        /// AttemptCount raised by one, and the connection copies that number as its Attempt.
        /// Example: a header at AttemptCount 2 becomes 3, and the connection's Attempt is 3. The
        /// header's id links the connection back to it.
        /// </summary>
        private void setSbrInProgress(WebApiViewModels.PayrollViewModels.SbrHeader outstandingHeader, WebApiViewModels.PayrollViewModels.SbrConnection newSbrConnection)
        {
            outstandingHeader.Status = (int)SbrStatusEnum.Processing;
            outstandingHeader.AttemptCount += 1;
            outstandingHeader.StatusDate = DateTime.Now;

            newSbrConnection.Attempt = outstandingHeader.AttemptCount;
            newSbrConnection.ConnectionStatus = (int)SbrStatusEnum.Processing;
            newSbrConnection.ConnectionTime = DateTime.Now;
            newSbrConnection.SbrHeaderId = outstandingHeader.idSbrHeader;
        }

        /// <summary>
        /// Short alias for String.IsNullOrEmpty. Whitespace-only strings count as present, so a
        /// value of " " still produces an element.
        /// </summary>
        private bool inoe(string str)
        {
            return String.IsNullOrEmpty(str);
        }

        /// <summary>
        /// Gives lowercase "true"/"false" for XML indicator values, where bool.ToString would give
        /// "True"/"False".
        /// </summary>
        private string trueOrFalseStringLc(bool value)
        {
            return value ? "true" : "false";
        }

        /// <summary>
        /// Builds a TFND0003 model for one declaration. The link's SbrDocumentId loads the
        /// declaration, whose PayrollCompanyID then loads the company details. Items are added in a
        /// set order: schemaRef, context, optional branch code, organisation names, address,
        /// optional contact name, phone, fax and email, the payee, and finally the company
        /// declaration. Optional facts are left null when their source value is empty.
        /// </summary>
        private WebApiViewModels.ATO.Tfnd.TFND0003 getSingleAtoTfndModel(WebApiViewModels.PayrollViewModels.SbrDocumentLink doclink,MeridianDbContext dbContext)
        {
            int tfndDecId = doclink.SbrDocumentId;

            Tfnd0003TfnDecController mpTfnd0003Controller = new Tfnd0003TfnDecController(dbContext);
            WebApiViewModels.SbrViewModels.Tfnd0003TfnDecView tfnd0003TfnDecDetails =
                mpTfnd0003Controller.GetTfnd003TfnDecDetails(tfndDecId);

            // A missing declaration stops the build with an exception, before any company lookup.
            if (tfnd0003TfnDecDetails == null)
                throw new Exception("TFN Declaration details not found - has this test been configured for your database?");

            int payrollCompanyId = tfnd0003TfnDecDetails.PayrollCompanyID;

            Tfnd0003PayrollCompanyController mpTfnd0003pcController
                = new Tfnd0003PayrollCompanyController(dbContext);
            WebApiViewModels.SbrViewModels.Tfnd0003PayrollCompanyView mpTfnd0003pcTable =
                mpTfnd0003pcController.GetTfnd003PayrollCompanyDetails(payrollCompanyId);

            WebApiViewModels.ATO.Tfnd.TFND0003 fnd0003 = new WebApiViewModels.ATO.Tfnd.TFND0003();

            List<object> items = new List<object>();

            // The schema reference goes first in Items.
            items.Add(new WebApiViewModels.ATO.Tfnd.schemaRef
            {
                type = "simple",
                href = "http://sbr.gov.au/taxonomy/sbr_au_reports/ato/tfnd/tfnd_0003/tfnd.0003.lodge.request.02.00.report.xsd"
            });
            
            // Identifies the reporting party by the company's identifier scheme and value. The
            // segment tags the context with the ReportingParty dimension member.
            WebApiViewModels.ATO.Tfnd.xbrlContextEntity reportPartyEntity = new WebApiViewModels.ATO.Tfnd.xbrlContextEntity
            {
                identifier = new WebApiViewModels.ATO.Tfnd.xbrlContextEntityIdentifier[] { new WebApiViewModels.ATO.Tfnd.xbrlContextEntityIdentifier { scheme = mpTfnd0003pcTable.IdentifierScheme, Value = mpTfnd0003pcTable.IdentifierValue } },
                segment = new WebApiViewModels.ATO.Tfnd.xbrlContextEntitySegment[]
                {
                    new WebApiViewModels.ATO.Tfnd.xbrlContextEntitySegment
                    {
                        explicitMember = new WebApiViewModels.ATO.Tfnd.explicitMember
                            {
                                dimension = "RprtPyType.02.12:ReportPartyTypeDimension",
                                Value = "RprtPyType.02.12:ReportingParty"
                            }
                    }
                }
            };


            // Every fact below uses contextRef "RP", so the facts point at this context only when
            // the company record's Context holds that same id.
            WebApiViewModels.ATO.Tfnd.xbrlContext context = new WebApiViewModels.ATO.Tfnd.xbrlContext
            {
                id = mpTfnd0003pcTable.Context,
                entity = new WebApiViewModels.ATO.Tfnd.xbrlContextEntity[] { reportPartyEntity },
                period = new WebApiViewModels.ATO.Tfnd.xbrlContextPeriod[] { new WebApiViewModels.ATO.Tfnd.xbrlContextPeriod { startDate = mpTfnd0003pcTable.StartDate, endDate = mpTfnd0003pcTable.EndDate } }
            };

            items.Add(context);

            // Added only when the nullable branch code has a value. ToString on the nullable gives
            // its number text.
            if (mpTfnd0003pcTable.OrganisationDetailsOrganisationBranchCode.HasValue)
                items.Add(new WebApiViewModels.ATO.Tfnd.OrganisationDetailsOrganisationBranchCode { contextRef = "RP", Value = mpTfnd0003pcTable.OrganisationDetailsOrganisationBranchCode.ToString() });

            // The organisation name is always added, even if its text is empty. A trading name is
            // added as a second OrganisationNameDetails only when its text is non-empty.
            items.Add(new WebApiViewModels.ATO.Tfnd.OrganisationNameDetails
            {
                OrganisationNameDetailsOrganisationalNameTypeCode = new WebApiViewModels.ATO.Tfnd.OrganisationNameDetailsOrganisationalNameTypeCode { contextRef = "RP", Value = mpTfnd0003pcTable.OrganisationNameDetailsOrganisationalNameTypeCode },
                OrganisationNameDetailsOrganisationalNameText = new WebApiViewModels.ATO.Tfnd.OrganisationNameDetailsOrganisationalNameText { contextRef = "RP", Value = mpTfnd0003pcTable.OrganisationNameDetailsOrganisationalNameText }
            });

            if (!inoe(mpTfnd0003pcTable.TradingOrgOrganisationNameDetailsOrganisationalNameText))
            {
                items.Add(new WebApiViewModels.ATO.Tfnd.OrganisationNameDetails
                {
                    OrganisationNameDetailsOrganisationalNameTypeCode = new WebApiViewModels.ATO.Tfnd.OrganisationNameDetailsOrganisationalNameTypeCode { contextRef = "RP", Value = mpTfnd0003pcTable.TradingOrgOrganisationNameDetailsOrganisationalNameTypeCode },
                    OrganisationNameDetailsOrganisationalNameText = new WebApiViewModels.ATO.Tfnd.OrganisationNameDetailsOrganisationalNameText { contextRef = "RP", Value = mpTfnd0003pcTable.TradingOrgOrganisationNameDetailsOrganisationalNameText }
                });
            }

            items.Add(new WebApiViewModels.ATO.Tfnd.AddressDetails
            {
                AddressDetailsOverseasAddressIndicator = mpTfnd0003pcTable.AddressDetailsOverseasAddressIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.AddressDetailsOverseasAddressIndicator
                {
                    contextRef = "RP",
                    Value = trueOrFalseStringLc(mpTfnd0003pcTable.AddressDetailsOverseasAddressIndicator.GetValueOrDefault(false))
                } : null,
                AddressDetailsUsageCode = new WebApiViewModels.ATO.Tfnd.AddressDetailsUsageCode { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsUsageCode },
                AddressDetailsAttentionToText = !inoe(mpTfnd0003pcTable.AddressDetailsAttentionToText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsAttentionToText { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsAttentionToText } : null,
                AddressDetailsLine1Text = new WebApiViewModels.ATO.Tfnd.AddressDetailsLine1Text { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsLine1Text },
                AddressDetailsLine2Text = !inoe(mpTfnd0003pcTable.AddressDetailsLine2Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine2Text { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsLine2Text } : null,
                AddressDetailsLine3Text = !inoe(mpTfnd0003pcTable.AddressDetailsLine3Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine3Text { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsLine3Text } : null,
                AddressDetailsLine4Text = !inoe(mpTfnd0003pcTable.AddressDetailsLine4Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine4Text { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsLine4Text } : null,
                AddressDetailsLocalityNameText = !inoe(mpTfnd0003pcTable.AddressDetailsLocalityNameText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLocalityNameText { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsLocalityNameText } : null,
                AddressDetailsPostcodeText = !inoe(mpTfnd0003pcTable.AddressDetailsPostcodeText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsPostcodeText { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsPostcodeText } : null,
                AddressDetailsStateOrTerritoryCode = !inoe(mpTfnd0003pcTable.AddressDetailsStateOrTerritoryCode) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsStateOrTerritoryCode { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsStateOrTerritoryCode } : null,
                AddressDetailsCountryNameText = !inoe(mpTfnd0003pcTable.AddressDetailsCountryNameText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsCountryNameText { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsCountryNameText.ToUpper() } : null,
                AddressDetailsCountryCode = !inoe(mpTfnd0003pcTable.AddressDetailsCountryCode) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsCountryCode { contextRef = "RP", Value = mpTfnd0003pcTable.AddressDetailsCountryCode.ToLower() } : null
            });

            // The contact person is added only when a full name is present.
            if (!inoe(mpTfnd0003pcTable.PersonUnstructuredNameFullNameText))
            {
                items.Add(new WebApiViewModels.ATO.Tfnd.PersonUnstructuredName
                {
                    PersonUnstructuredNameUsageCode = new WebApiViewModels.ATO.Tfnd.PersonUnstructuredNameUsageCode { contextRef = "RP", Value = mpTfnd0003pcTable.PersonUnstructuredNameUsageCode },
                    PersonUnstructuredNameFullNameText = new WebApiViewModels.ATO.Tfnd.PersonUnstructuredNameFullNameText { contextRef = "RP", Value = mpTfnd0003pcTable.PersonUnstructuredNameFullNameText }
                });
            }

            // Phone details are added only when a minimal number is present. Within them, only the
            // area code is optional.
            if (!inoe(mpTfnd0003pcTable.ElectronicContactTelephoneMinimalNumber))
            {
                items.Add(new WebApiViewModels.ATO.Tfnd.ElectronicContactTelephone
                {
                    ElectronicContactTelephoneUsageCode = new WebApiViewModels.ATO.Tfnd.ElectronicContactTelephoneUsageCode { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactTelephoneUsageCode },
                    ElectronicContactTelephoneAreaCode = !inoe(mpTfnd0003pcTable.ElectronicContactTelephoneAreaCode) ? new WebApiViewModels.ATO.Tfnd.ElectronicContactTelephoneAreaCode { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactTelephoneAreaCode } : null,
                    ElectronicContactTelephoneMinimalNumber = new WebApiViewModels.ATO.Tfnd.ElectronicContactTelephoneMinimalNumber { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactTelephoneMinimalNumber },
                    ElectronicContactTelephoneServiceLineCode = new WebApiViewModels.ATO.Tfnd.ElectronicContactTelephoneServiceLineCode { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactTelephoneServiceLineCode }
                });
            }

            // Fax follows the same rule as phone: the whole block depends on the minimal number,
            // and the area code is optional.
            if (!inoe(mpTfnd0003pcTable.ElectronicContactFacsimileMinimalNumber))
            {
                items.Add(new WebApiViewModels.ATO.Tfnd.ElectronicContactFacsimile
                {
                    ElectronicContactFacsimileUsageCode = new WebApiViewModels.ATO.Tfnd.ElectronicContactFacsimileUsageCode { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactFacsimileUsageCode },
                    ElectronicContactFacsimileAreaCode = !inoe(mpTfnd0003pcTable.ElectronicContactFacsimileAreaCode) ? new WebApiViewModels.ATO.Tfnd.ElectronicContactFacsimileAreaCode { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactFacsimileAreaCode } : null,
                    ElectronicContactFacsimileMinimalNumber = new WebApiViewModels.ATO.Tfnd.ElectronicContactFacsimileMinimalNumber { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactFacsimileMinimalNumber }
                });

            }

            // Email is added only when an address is present.
            if (!inoe(mpTfnd0003pcTable.ElectronicContactElectronicMailAddressText))
                items.Add(new WebApiViewModels.ATO.Tfnd.ElectronicContactElectronicMail
                {
                    ElectronicContactElectronicMailUsageCode = new WebApiViewModels.ATO.Tfnd.ElectronicContactElectronicMailUsageCode { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactElectronicMailUsageCode },
                    ElectronicContactElectronicMailAddressText = new WebApiViewModels.ATO.Tfnd.ElectronicContactElectronicMailAddressText { contextRef = "RP", Value = mpTfnd0003pcTable.ElectronicContactElectronicMailAddressText }
                });

            // Builds the payee. Each optional fact is null when its value is missing, dates use
            // yyyy-MM-dd, nullable numbers use their ToString text, and indicators use lowercase
            // true/false. PersonNameDetails always has two slots: the current name first, and the
            // previous name second, or null when there is no previous family name.
            WebApiViewModels.ATO.Tfnd.Payee singlePayee = new WebApiViewModels.ATO.Tfnd.Payee
            {
                IdentifiersTaxFileNumberIdentifier = !inoe(tfnd0003TfnDecDetails.IdentifiersTaxFileNumberIdentifier) ? new WebApiViewModels.ATO.Tfnd.IdentifiersTaxFileNumberIdentifier { contextRef = "RP", Value = tfnd0003TfnDecDetails.IdentifiersTaxFileNumberIdentifier } : null,
                IdentificationExemptionDetailsTFNExemptionTypeCode = tfnd0003TfnDecDetails.IdentificationExemptionDetailsTFNExemptionTypeCode.HasValue ? new WebApiViewModels.ATO.Tfnd.IdentificationExemptionDetailsTFNExemptionTypeCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.IdentificationExemptionDetailsTFNExemptionTypeCode.ToString() } : null,
                PersonDemographicDetailsBirthDate = tfnd0003TfnDecDetails.PersonDemographicDetailsBirthDate.HasValue ? new WebApiViewModels.ATO.Tfnd.PersonDemographicDetailsBirthDate { contextRef = "RP", Value = tfnd0003TfnDecDetails.PersonDemographicDetailsBirthDate.Value.ToString("yyyy-MM-dd") } : null,
                IdentifiersEmploymentPayrollNumberIdentifier = tfnd0003TfnDecDetails.IdentifiersEmploymentPayrollNumberIdentifier.HasValue ? new WebApiViewModels.ATO.Tfnd.IdentifiersEmploymentPayrollNumberIdentifier { contextRef = "RP", Value = tfnd0003TfnDecDetails.IdentifiersEmploymentPayrollNumberIdentifier.ToString() } : null,
                PaymentArrangementTerminationCode = !inoe(tfnd0003TfnDecDetails.PaymentArrangementTerminationCode) ? new WebApiViewModels.ATO.Tfnd.PaymentArrangementTerminationCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.PaymentArrangementTerminationCode } : null,
                ResidencyTaxPurposesPersonStatusIndicator = tfnd0003TfnDecDetails.ResidencyTaxPurposesPersonStatusIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.ResidencyTaxPurposesPersonStatusIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.ResidencyTaxPurposesPersonStatusIndicator.GetValueOrDefault(false)) } : null,
                PaymentArrangementPaymentBasisCode = !inoe(tfnd0003TfnDecDetails.PaymentArrangementPaymentBasisCode) ? new WebApiViewModels.ATO.Tfnd.PaymentArrangementPaymentBasisCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.PaymentArrangementPaymentBasisCode } : null,
                TaxOffsetClaimTaxFreeThresholdIndicator = tfnd0003TfnDecDetails.TaxOffsetClaimTaxFreeThresholdIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.TaxOffsetClaimTaxFreeThresholdIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.TaxOffsetClaimTaxFreeThresholdIndicator.GetValueOrDefault(false)) } : null,
                TaxOffsetClaimSeniorAustraliansTaxOffsetIndicator = tfnd0003TfnDecDetails.TaxOffsetClaimSeniorAustraliansTaxOffsetIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.TaxOffsetClaimSeniorAustraliansTaxOffsetIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.TaxOffsetClaimSeniorAustraliansTaxOffsetIndicator.GetValueOrDefault(false)) } : null,
                TaxOffsetClaimZoneIndicator = tfnd0003TfnDecDetails.TaxOffsetClaimZoneIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.TaxOffsetClaimZoneIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.TaxOffsetClaimZoneIndicator.GetValueOrDefault(false)) } : null,
                TaxOffsetClaimOverseasForcesIndicator = tfnd0003TfnDecDetails.TaxOffsetClaimOverseasForcesIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.TaxOffsetClaimOverseasForcesIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.TaxOffsetClaimOverseasForcesIndicator.GetValueOrDefault(false)) } : null,
                TaxOffsetClaimDependantSpouseIndicator = tfnd0003TfnDecDetails.TaxOffsetClaimDependantSpouseIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.TaxOffsetClaimDependantSpouseIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.TaxOffsetClaimDependantSpouseIndicator.GetValueOrDefault(false)) } : null,
                TaxOffsetClaimParentSpouseOrInvalidRelativeIndicator = tfnd0003TfnDecDetails.TaxOffsetClaimParentSpouseOrInvalidRelativeIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.TaxOffsetClaimParentSpouseOrInvalidRelativeIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.TaxOffsetClaimParentSpouseOrInvalidRelativeIndicator.GetValueOrDefault(false)) } : null,
                StudentLoanHigherEducationLoanProgrammeIndicator = tfnd0003TfnDecDetails.StudentLoanHigherEducationLoanProgrammeIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.StudentLoanHigherEducationLoanProgrammeIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.StudentLoanHigherEducationLoanProgrammeIndicator.GetValueOrDefault(false)) } : null,
                StudentLoanTradeSupportIndicator = tfnd0003TfnDecDetails.StudentLoanTradeSupportIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.StudentLoanTradeSupportIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.StudentLoanTradeSupportIndicator.GetValueOrDefault(false)) } : null,
                StudentLoanStudentStartupLoanIndicator = tfnd0003TfnDecDetails.StudentLoanStudentStartupLoanIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.StudentLoanStudentStartupLoanIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.StudentLoanStudentStartupLoanIndicator.GetValueOrDefault(false)) } : null,
                StudentLoanStudentStartupLoanAbstudyIndicator = tfnd0003TfnDecDetails.StudentLoanStudentStartupLoanAbstudyIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.StudentLoanStudentStartupLoanAbstudyIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.StudentLoanStudentStartupLoanAbstudyIndicator.GetValueOrDefault(false)) } : null,
                StudentLoanStudentFinancialSupplementSchemeIndicator = tfnd0003TfnDecDetails.StudentLoanStudentFinancialSupplementSchemeIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.StudentLoanStudentFinancialSupplementSchemeIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.StudentLoanStudentFinancialSupplementSchemeIndicator.GetValueOrDefault(false)) } : null,
                PersonNameDetails = new WebApiViewModels.ATO.Tfnd.PersonNameDetail[2]{

                        /*Firstnames / Surname etc current */
                        new WebApiViewModels.ATO.Tfnd.PersonNameDetail
                        {
                            // The current name's type code, currency code and family name are
                            // always set. Given and other given names are optional.
                            PersonNameDetailsPersonNameTypeCode = new WebApiViewModels.ATO.Tfnd.PersonNameDetailsPersonNameTypeCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.CurrentPersonNameDetailsPersonNameTypeCode },
                            PersonNameDetailsCurrencyCode = new WebApiViewModels.ATO.Tfnd.PersonNameDetailsCurrencyCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.CurrentPersonNameDetailsCurrencyCode },
                            PersonNameDetailsFamilyNameText = new WebApiViewModels.ATO.Tfnd.PersonNameDetailsFamilyNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.CurrentPersonNameDetailsFamilyNameText },
                            PersonNameDetailsGivenNameText = !inoe(tfnd0003TfnDecDetails.CurrentPersonNameDetailsGivenNameText) ? new WebApiViewModels.ATO.Tfnd.PersonNameDetailsGivenNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.CurrentPersonNameDetailsGivenNameText } : null,
                            PersonNameDetailsOtherGivenNameText = !inoe(tfnd0003TfnDecDetails.CurrentPersonNameDetailsOtherGivenNameText) ? new WebApiViewModels.ATO.Tfnd.PersonNameDetailsOtherGivenNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.CurrentPersonNameDetailsOtherGivenNameText } : null
                        },

                        /*Firstnames / Surname etc previous */
                        !inoe(tfnd0003TfnDecDetails.PreviousPersonNameDetailsFamilyNameText) ? new  WebApiViewModels.ATO.Tfnd.PersonNameDetail
                        {
                            PersonNameDetailsPersonNameTypeCode =                                        new WebApiViewModels.ATO.Tfnd.PersonNameDetailsPersonNameTypeCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.PreviousPersonNameDetailsPersonNameTypeCode },
                            PersonNameDetailsCurrencyCode = new WebApiViewModels.ATO.Tfnd.PersonNameDetailsCurrencyCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.PreviousPersonNameDetailsCurrencyCode },
                            PersonNameDetailsFamilyNameText = new WebApiViewModels.ATO.Tfnd.PersonNameDetailsFamilyNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.PreviousPersonNameDetailsFamilyNameText },
                            PersonNameDetailsGivenNameText = !inoe(tfnd0003TfnDecDetails.PreviousPersonNameDetailsGivenNameText) ? new WebApiViewModels.ATO.Tfnd.PersonNameDetailsGivenNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.PreviousPersonNameDetailsGivenNameText } : null,
                            PersonNameDetailsOtherGivenNameText = !inoe(tfnd0003TfnDecDetails.PreviousPersonNameDetailsOtherGivenNameText) ? new WebApiViewModels.ATO.Tfnd.PersonNameDetailsOtherGivenNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.PreviousPersonNameDetailsOtherGivenNameText } : null
                        } : null
                    }
            };

            if (!inoe(tfnd0003TfnDecDetails.AddressDetailsLine1Text))
            {
                singlePayee.AddressDetails = new WebApiViewModels.ATO.Tfnd.AddressDetails
                {
                    AddressDetailsOverseasAddressIndicator = tfnd0003TfnDecDetails.AddressDetailsOverseasAddressIndicator.HasValue ? new WebApiViewModels.ATO.Tfnd.AddressDetailsOverseasAddressIndicator { contextRef = "RP", Value = trueOrFalseStringLc(tfnd0003TfnDecDetails.AddressDetailsOverseasAddressIndicator.GetValueOrDefault(false)) } : null,
                    AddressDetailsUsageCode = !inoe(tfnd0003TfnDecDetails.AddressDetailsUsageCode) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsUsageCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsUsageCode } : null,
                    AddressDetailsAttentionToText = !inoe(tfnd0003TfnDecDetails.AddressDetailsAttentionToText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsAttentionToText { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsAttentionToText } : null,
                    AddressDetailsLine1Text = !inoe(tfnd0003TfnDecDetails.AddressDetailsLine1Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine1Text { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsLine1Text } : null,
                    AddressDetailsLine2Text = !inoe(tfnd0003TfnDecDetails.AddressDetailsLine2Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine2Text { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsLine2Text } : null,
                    AddressDetailsLine3Text = !inoe(tfnd0003TfnDecDetails.AddressDetailsLine3Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine3Text { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsLine3Text } : null,
                    AddressDetailsLine4Text = !inoe(tfnd0003TfnDecDetails.AddressDetailsLine4Text) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLine4Text { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsLine4Text } : null,
                    AddressDetailsLocalityNameText = !inoe(tfnd0003TfnDecDetails.AddressDetailsLocalityNameText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsLocalityNameText { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsLocalityNameText } : null,
                    AddressDetailsPostcodeText = !inoe(tfnd0003TfnDecDetails.AddressDetailsPostcodeText) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsPostcodeText { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsPostcodeText } : null,
                    AddressDetailsStateOrTerritoryCode = !inoe(tfnd0003TfnDecDetails.AddressDetailsStateOrTerritoryCode) ? new WebApiViewModels.ATO.Tfnd.AddressDetailsStateOrTerritoryCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.AddressDetailsStateOrTerritoryCode } : null
                };
            }

            // The payee's own declaration. The signature date is formatted only when it is set.
            singlePayee.Declaration = new WebApiViewModels.ATO.Tfnd.Declaration
            {
                DeclarationStatementTypeCode = new WebApiViewModels.ATO.Tfnd.DeclarationStatementTypeCode { contextRef = "RP", Value = tfnd0003TfnDecDetails.DeclarationStatementTypeCode },
                DeclarationStatementAcceptedIndicator = new WebApiViewModels.ATO.Tfnd.DeclarationStatementAcceptedIndicator { contextRef = "RP", Value = tfnd0003TfnDecDetails.DeclarationStatementAcceptedIndicator },
                DeclarationSignatoryIdentifierText = !inoe(tfnd0003TfnDecDetails.DeclarationSignatoryIdentifierText) ? new WebApiViewModels.ATO.Tfnd.DeclarationSignatoryIdentifierText { contextRef = "RP", Value = tfnd0003TfnDecDetails.DeclarationSignatoryIdentifierText } : null,
                DeclarationSignatureDate = tfnd0003TfnDecDetails.DeclarationSignatureDate != null ? new WebApiViewModels.ATO.Tfnd.DeclarationSignatureDate { contextRef = "RP", Value = tfnd0003TfnDecDetails.DeclarationSignatureDate.Value.ToString("yyyy-MM-dd") } : null
            };

            items.Add(singlePayee);

            // A second, company-level declaration, built from the company record, closes the item
            // list.
            items.Add(new WebApiViewModels.ATO.Tfnd.Declaration
            {
                DeclarationStatementTypeCode = new WebApiViewModels.ATO.Tfnd.DeclarationStatementTypeCode { contextRef = "RP", Value = mpTfnd0003pcTable.DeclarationStatementTypeCode },
                DeclarationStatementAcceptedIndicator = new WebApiViewModels.ATO.Tfnd.DeclarationStatementAcceptedIndicator { contextRef = "RP", Value = mpTfnd0003pcTable.DeclarationStatementAcceptedIndicator },
                DeclarationSignatoryIdentifierText = !inoe(mpTfnd0003pcTable.DeclarationSignatoryIdentifierText) ? new WebApiViewModels.ATO.Tfnd.DeclarationSignatoryIdentifierText { contextRef = "RP", Value = mpTfnd0003pcTable.DeclarationSignatoryIdentifierText } : null,
                DeclarationSignatureDate = mpTfnd0003pcTable.DeclarationSignatureDate != null ? new WebApiViewModels.ATO.Tfnd.DeclarationSignatureDate { contextRef = "RP", Value = mpTfnd0003pcTable.DeclarationSignatureDate.Value.ToString("yyyy-MM-dd") } : null
            });

            // The order items were added in becomes the order in the model's Items array.
            fnd0003.Items = items.ToArray();

            return fnd0003;
        }

        /// <summary>
        /// Has an empty body, so calling it does nothing.
        /// </summary>
        public void SbrWriteResponse()
        {

        }
    }
}
