/*
 * Wraps HTTP access to the gateway. The constructor stores credentials, identity values, BMS
 * values and one request URI, and GetClient turns them into a fresh HttpClient with Basic
 * authentication, identification headers and an XML Accept header. GetAsyncResponse sends a GET
 * and PostPayload sends an XML POST to that URI; each builds its own client and disposes it before
 * returning the response. Errors from the GET path are reported through the OnLogError event. The
 * constructor and GetClient both change process-wide ServicePointManager settings.
 */
using System;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Net.Http.Headers;
using System.Net;
using System.Net.Security;

namespace SbrConnectLib
{

    public class SuperChoiceConnect
    {
        public string UserName { get; set; }
        public string Password { get; set; }
        public string RequestUri { get; set; }

        public string ClientID { get; set; }
        public string MessageID { get; set; }
        public string ProductID { get; set; }

        public string BmsVendor { get; set; }
        public string BmsName { get; set; }
        public string BmsVersion { get; set; }
        /// <summary>
        /// Passes the message to OnLogError subscribers. With no subscriber the message is thrown
        /// as an exception instead, so callers that expect logging to absorb errors must subscribe
        /// first.
        /// </summary>
        protected virtual void LogError(String errorMessage)
        {
            if (OnLogError != null)
                OnLogError(errorMessage);
            else
                throw new Exception("Error Log not attached.  Error found: " + errorMessage);
        }
        public SuperChoiceConnect(string userName, string password, string clientid, string messageid, string productid, string requestUri,
            string bmsVendor, string bmsName, string bmsVersion)
        {
            UserName = userName;
            Password = password;
            ClientID = clientid;
            MessageID = messageid;
            ProductID = productid;
            RequestUri = requestUri;
            BmsName = bmsName;
            BmsVendor = bmsVendor;
            BmsVersion = bmsVersion;

            // ServicePointManager values are static, so these settings apply to every connection
            // in the process, not just to this instance. SystemDefault leaves the choice of TLS
            // version to the operating system.
            ServicePointManager.DefaultConnectionLimit = 5000;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault;
        }
        /// <summary>
        /// Accepts a server certificate only when the SSL stack reported no policy errors, so a
        /// name mismatch or an untrusted chain still fails the request.
        /// </summary>
        public static bool TrustAllCertificatesCallback(object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors errors)
        {
            return errors == SslPolicyErrors.None;
        }

        public HttpClient GetClient()
        {

            ServicePointManager.DefaultConnectionLimit = 5000;

            // Removing before adding keeps exactly one subscription on the static callback,
            // however many clients are created. Removing a handler that is not attached does
            // nothing.
            ServicePointManager.ServerCertificateValidationCallback -= TrustAllCertificatesCallback;
            ServicePointManager.ServerCertificateValidationCallback += TrustAllCertificatesCallback;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault;

            HttpClientHandler handler = null;

            HttpClient client = handler != null ? new HttpClient(handler) : new HttpClient();

            client.DefaultRequestHeaders.Accept.Clear();
            // 500 seconds is far longer than the 100-second HttpClient default, so slow gateway
            // replies are waited for rather than cancelled.
            client.Timeout = TimeSpan.FromSeconds(500);

            // Base64 encode the username / password combo
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic",
                Convert.ToBase64String(Encoding.ASCII.GetBytes(string.Format("{0}:{1}", UserName, Password))));

            client.DefaultRequestHeaders.Add("X-Client-ID", ClientID);
            client.DefaultRequestHeaders.Add("X-Product-ID", ProductID);

            // The BMS headers are sent only when their value is non-empty. MessageID below is sent
            // for any non-null value, including an empty string.
            if (!string.IsNullOrEmpty(BmsName))
            {
                client.DefaultRequestHeaders.Add("X-Bms-Name", BmsName);
            }
            if (!string.IsNullOrEmpty(BmsVendor))
            {
                client.DefaultRequestHeaders.Add("X-Bms-Vendor", BmsVendor);
            }
            if (!string.IsNullOrEmpty(BmsVersion))
            {
                client.DefaultRequestHeaders.Add("X-Bms-Version", BmsVersion);
            }

            // Message ID may be supplied for certain requests
            if (MessageID != null)
            {
                client.DefaultRequestHeaders.Add("X-Message-ID", MessageID);
            }

            // Setup the header to return XML
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/xml"));


            return client;
        }

        /// <summary>
        /// Blocks on the GET through .Result, so failures arrive wrapped in an AggregateException.
        /// The message logged is that of the inner exception's own inner exception when there is
        /// one, and otherwise that of the inner exception.
        /// </summary>
        public HttpResponseMessage GetAsyncResponse()
        {
            HttpClient client = GetClient();
            try
            {
                // Fetch the response synchronously - but it is an async request
                HttpResponseMessage httpResponse = client.GetAsync(RequestUri).Result;

                return httpResponse;
            }
            catch (Exception ex)
            {
                if (ex.InnerException != null)
                {
                    var exceptionMessage = ex.InnerException.InnerException != null ? ex.InnerException.InnerException.Message : ex.InnerException.Message;
                    LogError(exceptionMessage);
                    // Wrapped failures are logged and rethrown. Only an exception with no inner
                    // exception is swallowed, and then null is returned to the caller.
                    throw new Exception(exceptionMessage, ex);
                }
                LogError(ex.Message);
                return null;
            }
            finally
            {
                // GetAsync buffers the whole body by default before it completes, so the returned
                // response can still be read after the client is disposed.
                client.Dispose();
                client = null;
            }


        }

        /// <summary>
        /// Logs any non-2xx status through LogError, which throws when no handler is attached.
        /// Otherwise it returns the status code unchanged.
        /// </summary>
        public HttpStatusCode HandleResponse(HttpResponseMessage response)
        {
            if (!response.IsSuccessStatusCode)
                LogError("Error: " + response.StatusCode.ToString());
            return response.StatusCode;
        }

        /// <summary>
        /// There is no catch here, unlike the GET path. Network failures propagate as the
        /// AggregateException from .Result, and the client is disposed in finally either way.
        /// </summary>
        public HttpResponseMessage PostPayload(string pl)
        {
            HttpClient client = GetClient();
            try
            {
                var stringContent = new StringContent(pl, Encoding.UTF8, "application/xml");
                HttpResponseMessage resp = client.PostAsync(RequestUri, stringContent).Result;
                return resp;
            }
            finally
            {
                client.Dispose();
                client = null;
            }

        }


        /// <summary>
        /// Subscribers receive every message passed to LogError. With no subscriber, each logged
        /// error becomes a thrown exception.
        /// </summary>
        public event LogErrorHandler OnLogError;
    }

    public delegate void LogErrorHandler(String errorMessage);


}
