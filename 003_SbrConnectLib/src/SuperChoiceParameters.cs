/*
 * Holds the settings one gateway run needs: credentials, header values, database connection
 * details, the target header id and an export file name. It also derives the request URI from
 * them. Setting Environment, Gateway or ServiceType each recomputes RequestURI from application
 * settings. Whichever of the three is assigned last therefore decides the final URI, and a URI
 * assigned directly is overwritten by the next such change. Two small enums name the PAYEVNT
 * service variants and the gateway choice.
 */
using WebApiViewModels.Utils;
using System;
using System.Configuration;

namespace SbrConnectLib
{
    /// <summary>
    /// Each member carries its gateway service identifier in a Description attribute.
    /// </summary>
    public enum PayEvntServiceTypes
    {
        [System.ComponentModel.Description("payevnt.0003.2018.submit")]
        PAYEVNT0003,
        [System.ComponentModel.Description("payevnt.0003.2018.update")]
        PAYEVNT0003U
    }
    /// <summary>
    /// AAG selects the aag.* application settings in SetRequestUri. Any other value builds the
    /// stp.* prefix plus an endpoint name.
    /// </summary>
    public enum SbrGateway
    {
        SC, AAG
    }
    public class SuperChoiceParameters
    {
        /// <summary>
        /// Endpoint names appended to the stp.* base address, one for each SuperChoiceServiceTypes
        /// value that SetRequestUri handles.
        /// </summary>
        private const string ScEndpointPayrollReporting = @"payrollReporting";
        private const string ScEndpointPayrollUpdate = "payrollReportingUpdate";
        private const string ScEndpointPayrollPresubmit = "payrollReportingPreSubmission";
        private const string ScEndpointPayrollPresubmitUpdate = "payrollReportingUpdatePreSubmission";
        private const string ScEndpointPayrollResult = "payrollReportingResult";
        private const string ScEndpointAuthenticate = "authenticateCredential";
        private string _environment;
        private SbrGateway _gateway;
        /// <summary>
        /// Backing fields exist so that each setter can store its value first and then call
        /// SetRequestUri with the new state.
        /// </summary>
        private SuperChoiceServiceTypes _serviceType;

        public SuperChoiceOption Option { get; set; }
        public SuperChoiceServiceTypes ServiceType
        {
            get { return _serviceType; }
            set 
            { 
                _serviceType = value;
                SetRequestUri();
            }
        } 
        
        
        public string Environment
        {
            get { return _environment;}
            set 
            { 
                _environment = value;
                SetRequestUri();
            }
        }

        /// <summary>
        /// Does nothing until Environment is set. The environment check ignores case: "LIVE" or
        /// "Live" picks the live setting, and every other value picks the test one.
        /// </summary>
        private void SetRequestUri()
        {
            if (Environment != null)
            {
                if (Gateway == SbrGateway.AAG)
                {
                    // The AAG address does not depend on ServiceType, so every service type posts
                    // to the same URI.
                    RequestURI = Environment.ToLower() == "live" ? ConfigurationManager.AppSettings.Get("aag.liveUri") : ConfigurationManager.AppSettings.Get("aag.testUri");
                }
                else
                {
                    string prefix;
                    if (Environment.ToLower() == "live")
                    {
                        prefix = ConfigurationManager.AppSettings.Get("stp.liveUri");
                    }
                    else
                    {
                        prefix = ConfigurationManager.AppSettings.Get("stp.testUri");
                    }
                    // No separator is inserted, so the configured prefix must end exactly where
                    // the endpoint name begins. For example, a prefix ending in '/' with GetResult
                    // gives ".../payrollReportingResult". Unknown and ExportXMLReport have no case
                    // and leave RequestURI at its previous value.
                    switch (ServiceType)
                    {
                        case SuperChoiceServiceTypes.AuthenticateCredential:
                            RequestURI = prefix + ScEndpointAuthenticate;
                            break;
                        case SuperChoiceServiceTypes.PreSubmitReport:
                            RequestURI = prefix + ScEndpointPayrollPresubmit;
                            break;
                        case SuperChoiceServiceTypes.PreSubmitUpdate:
                            RequestURI = prefix + ScEndpointPayrollPresubmitUpdate;
                            break;
                        case SuperChoiceServiceTypes.SubmitReport:
                            RequestURI = prefix + ScEndpointPayrollReporting;
                            break;
                        case SuperChoiceServiceTypes.SubmitUpdate:
                            RequestURI = prefix + ScEndpointPayrollUpdate;
                            break;
                        case SuperChoiceServiceTypes.GetResult:
                            RequestURI = prefix + ScEndpointPayrollResult;
                            break;
                    }
                }
            }
        }

        public string UserId { get; set; }
        public string Password { get; set; }
        public string ClientId { get; set; }
        /// <summary>
        /// 0 means no header. The workflow reads or writes header data only when this value is
        /// greater than 0.
        /// </summary>
        public int SbrHeaderId { get; set; }
        public string RequestURI { get; set; }
        public string MessageId { get; set; }
        public string ProductId { get; set; }
        /// <summary>
        /// The workflow compares this with DbTypeEnum.Meridian.ToString(). Any other value,
        /// including null, selects the WageEasy database path.
        /// </summary>
        public string DbType { get; set; }
        public string DbServerName { get; set; }
        public string DbName { get; set; }
        public string DbUserName { get; set; }
        public string DbPassword { get; set; }

        public string CmnDbServerName { get; set; }
        public string CmnDbName { get; set; }
        public string CmnDbUserName { get; set; }
        public string CmnDbPassword { get; set; }
        public string BmsName { get; set; }
        public string BmsVendor { get; set; }
        public string BmsVersion { get; set; }
        public string SoftwareSubscriptionId { get; set; }
        public string id1 { get; set; }
        public string id2 { get; set; }
        public string id3 { get; set; }
        public string id4 { get; set; }
        /// <summary>
        /// A value other than "" makes the workflow write the payload to this path instead of
        /// calling the gateway, unless Option is AuthenticateCredential.
        /// </summary>
        public string FileName { get; set; }

        public SbrGateway Gateway
        {
            get { return _gateway; }
            set 
            { 
                _gateway = value;
                SetRequestUri();
            }
        }
        /// <summary>
        /// Starts as UNKNOWN and is replaced from the header's service type. UNKNOWN routes payload
        /// and save calls to the 0003 controllers.
        /// </summary>
        public SbrEnums.SbrPayEventTypes SbrPayEventType { get; set; } = SbrEnums.SbrPayEventTypes.UNKNOWN;
    }
}
