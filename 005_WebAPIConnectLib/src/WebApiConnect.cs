/*
 * Wraps a REST web API in mostly blocking calls. Most request methods get a fresh HttpClient from
 * GetClient, which applies the base address, optional Basic and Api-Key headers, an optional proxy
 * and a timeout. They send one request to a fixed relative route, wait on .Result, and dispose the
 * client. Many GETs go through GetAsyncResponse, which logs transport failures and returns null.
 * Callers then pass the response to HandleResponse, which logs non-success codes, and deserialize
 * the body only on 200 OK. Every logged error goes through LogError, which throws when no
 * OnLogError handler is attached. The connection properties are read again at each GetClient call,
 * so a change applies from the next request.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;

using WebApiViewModels.ViewModels;


namespace WebAPIConnectLib
{
    /// <summary>
    /// Each instance holds one set of credentials and endpoint settings and builds a new HttpClient
    /// per request. No client or response is kept between calls; the only shared state is these
    /// properties and the process-wide ServicePointManager settings.
    /// </summary>
    public class WebApiConnect
    {
        /// <summary>
        /// Joined with Password as "UserName:Password" for the Basic Authorization header when
        /// UseAuthHeader is true.
        /// </summary>
        public string UserName { get; set; }
        public string Password { get; set; }
        /// <summary>
        /// Sent Base64-encoded in the Api-Key header when UseApiHeader is true. If it is null at
        /// that point, Encoding.ASCII.GetBytes throws an ArgumentNullException.
        /// </summary>
        public string ApiKey { get; set; }
        /// <summary>
        /// Root of every relative route. GetClient adds a trailing slash when one is missing. It
        /// must be set before any request, since the parameterless constructor leaves it null and
        /// GetClient calls EndsWith on it.
        /// </summary>
        public string ApiUrl { get; set; }
        /// <summary>
        /// A null or empty value means no proxy handler is created and the default HttpClient
        /// handler is used.
        /// </summary>
        public string ProxyUrl { get; set; }
        /// <summary>
        /// Only looked at when ProxyUrl is set. A non-empty value makes GetClient attach a
        /// NetworkCredential built with ProxyPassword to the WebProxy.
        /// </summary>
        public string ProxyUsername { get; set; }
        public string ProxyPassword { get; set; }
        /// <summary>
        /// The 4- and 7-argument constructors set this to true, the 6-argument one takes it as a
        /// parameter, and the parameterless constructor leaves it false.
        /// </summary>
        public bool UseAuthHeader { get; set; }
        public bool UseApiHeader { get; set; }

        /// <summary>
        /// Receives every error message this class reports. Without a subscriber, LogError throws
        /// instead, so any logged failure becomes an exception in the caller.
        /// </summary>
        public event LogErrorHandler OnLogError;
        /// <summary>
        /// Central error sink used by HandleResponse and the catch blocks. With a handler, the
        /// message is passed on and the calling method continues, usually returning null. Without
        /// one, an Exception carrying the message is thrown. Because several catch blocks call
        /// this, a missing handler turns a caught failure back into a thrown one. Subclasses may
        /// override it, since it is virtual.
        /// </summary>
        protected virtual void LogError(string errorMessage)
        {
            if (OnLogError != null)
                OnLogError(errorMessage);
            else throw new Exception("Error Log not attached.  Error found: " + errorMessage);
        }


        /// <summary>
        /// Takes both header flags from the caller, leaving the proxy fields null. It also sets
        /// ServicePointManager.DefaultConnectionLimit and SecurityProtocol. These are static, so
        /// the values apply to the whole process and not only to this instance.
        /// </summary>
        public WebApiConnect(string userName, string password, string apiKey, string apiUrl, bool useAuthHeader, bool useApiHeader)
        {
            UserName = userName;
            Password = password;
            ApiKey = apiKey;
            ApiUrl = apiUrl;
            UseApiHeader = useApiHeader;
            UseAuthHeader = useAuthHeader;
            // Raises the per-host connection cap for every ServicePoint in the process. GetClient
            // sets it again on each call, so it holds even when the parameterless constructor was
            // used.
            System.Net.ServicePointManager.DefaultConnectionLimit = 5000;
            // Assigning the value replaces the whole protocol set, so only TLS 1.2 is enabled for
            // the process from here on, not added to what was enabled before.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
        }
        /// <summary>
        /// Same as the 6-argument form, except both the Basic and Api-Key headers are switched on.
        /// This is the usual direct-connection setup.
        /// </summary>
        public WebApiConnect(string userName, string password, string apiKey, string apiUrl)
        {
            UserName = userName;
            Password = password;
            ApiKey = apiKey;
            ApiUrl = apiUrl;
            UseApiHeader = true;
            UseAuthHeader = true;
            System.Net.ServicePointManager.DefaultConnectionLimit = 5000;
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
        }
        /// <summary>
        /// Adds proxy settings to the 4-argument setup and turns both headers on. GetClient builds
        /// the proxy handler from ProxyUrl, ProxyUsername and ProxyPassword.
        /// </summary>
        public WebApiConnect(string userName, string password, string apiKey, string apiUrl, string proxyUrl, string proxyUsername, string proxyPassword)
        {
            UserName = userName;
            Password = password;
            ApiKey = apiKey;
            ApiUrl = apiUrl;
            ProxyUrl = proxyUrl;
            ProxyUsername = proxyUsername;
            ProxyPassword = proxyPassword;
            UseApiHeader = true;
            UseAuthHeader = true;
            System.Net.ServicePointManager.DefaultConnectionLimit = 5000;
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
        }
        /// <summary>
        /// Leaves every property at its default: null strings and both header flags false. ApiUrl
        /// and the needed credentials have to be assigned before the first request.
        /// </summary>
        public WebApiConnect() { }
        /// <summary>
        /// Shaped like a RemoteCertificateValidationCallback. It accepts a server certificate only
        /// when the validation reported no policy errors. For example,
        /// SslPolicyErrors.RemoteCertificateNameMismatch gives false and the connection is refused.
        /// Nothing in this class registers it.
        /// </summary>
        public static bool TrustAllCertificatesCallback(object sender, X509Certificate cert, X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            return errors == System.Net.Security.SslPolicyErrors.None;
        }
        /// <summary>
        /// Builds a new, fully configured client for a single request; callers dispose it when
        /// done. The timeout is given in seconds, and the default 2500 works out to 41 minutes 40
        /// seconds. Proxy, base address and headers are read from the current property values, so
        /// different calls can use different settings.
        /// </summary>
        public HttpClient GetClient(int timeoutSeconds = 2500)
        {
            System.Net.ServicePointManager.DefaultConnectionLimit = 5000;
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
            HttpClientHandler proxyHandler = null;
            // The proxy handler is built only when a proxy address is configured; otherwise
            // proxyHandler stays null and the parameterless HttpClient constructor is used.
            if (!string.IsNullOrEmpty(ProxyUrl))
            {
                if (!string.IsNullOrEmpty(ProxyUsername))
                {
                    // Proxy login comes only from ProxyUsername and ProxyPassword;
                    // UseDefaultCredentials is false, so the process identity is not sent to the
                    // proxy.
                    var proxyAccount = new System.Net.NetworkCredential(ProxyUsername, ProxyPassword);
                    // WebProxy(address, true, null, credentials) sets bypassOnLocal to true, so
                    // local addresses skip the proxy, and uses no extra bypass list.
                    proxyHandler = new HttpClientHandler
                    {
                        UseDefaultCredentials = false,
                        Proxy = new WebProxy(ProxyUrl, true, null, proxyAccount),
                        UseProxy = true,
                    };
                }
                else
                {
                    proxyHandler = new HttpClientHandler
                    {
                        UseDefaultCredentials = false,
                        Proxy = new WebProxy(ProxyUrl),
                        UseProxy = true
                    };
                }
            }

            HttpClient client = proxyHandler != null ? new HttpClient(proxyHandler) : new HttpClient();
            
                // The trailing slash matters for how relative URIs resolve. With a base of
                // "…/svc", the route "api/User/" would replace the "svc" segment; with "…/svc/",
                // it is appended after it. A null ApiUrl throws a NullReferenceException here.
                client.BaseAddress = new Uri(ApiUrl.EndsWith("/") ? ApiUrl : ApiUrl + "/");
                // Clears any Accept entries, so requests carry no explicit Accept header unless a
                // method adds one itself.
                client.DefaultRequestHeaders.Accept.Clear();                
                client.Timeout = TimeSpan.FromSeconds(timeoutSeconds);
                if (UseAuthHeader)
                {
                    // Builds the standard Basic credential: "user:password" is ASCII-encoded and
                    // then Base64-encoded. For example, UserName "a" and Password "b" give "a:b",
                    // which becomes "Basic YTpi". Encoding.ASCII replaces characters outside ASCII
                    // with '?', so such characters do not reach the server as typed.
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(string.Format("{0}:{1}", UserName, Password))));
                }
                if (UseApiHeader)
                {
                    // The key is sent Base64-encoded rather than as plain text, using the same
                    // ASCII conversion as the Basic header.
                    client.DefaultRequestHeaders.Add("Api-Key", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(ApiKey)));
                }

                    
                    return client;

        }

        /// <summary>
        /// Shared GET helper for most read methods. It blocks on GetAsync with .Result, so failures
        /// arrive wrapped in an AggregateException. On failure it logs the most specific message
        /// and returns null, and callers treat null as "no response". The client is disposed before
        /// the response is used. GetAsync with default options has already read the whole body by
        /// then, so callers can still read Content.
        /// </summary>
        public HttpResponseMessage GetAsyncResponse(string requestUri, int timeoutSeconds = 2500)
        {
            HttpClient client = GetClient(timeoutSeconds);
            try
            {
                var response = client.GetAsync(requestUri).Result;
                return response;
            }
            catch (Exception exc)
            {
                // Unwraps at most two levels. For an AggregateException around an
                // HttpRequestException around a socket or web error, the innermost message is
                // logged. If only one level is present, its message is logged instead.
                if (exc.InnerException != null)
                {
                    LogError(exc.InnerException.InnerException != null ? exc.InnerException.InnerException.Message : exc.InnerException.Message);
                }
                else
                    LogError(exc.Message);
                // Reached only when LogError returned normally, meaning a handler is attached.
                // Without one, the exception from LogError leaves this method instead, after the
                // finally block has disposed the client.
                return null;
            }
            finally 
            { 
                client.Dispose();
                client = null;
            }
        }

        /// <summary>
        /// Awaiting version of GetAsyncResponse, used by GetLiveEmployeeDetails. It always uses
        /// GetClient's default timeout. Because await rethrows the original exception rather than
        /// an AggregateException, the unwrapping below starts one level deeper than in the blocking
        /// helper. The client is disposed only after the await finishes.
        /// </summary>
        private async Task<HttpResponseMessage> GetRealAsyncResponse(string requestUri)
        {
            HttpClient client = GetClient();
            try
            {
                var response = await client.GetAsync(requestUri);
                return response;
            }
            catch (Exception exc)
            {
                if (exc.InnerException != null)
                {
                    LogError(exc.InnerException.InnerException != null ? exc.InnerException.InnerException.Message : exc.InnerException.Message);
                }
                else
                    LogError(exc.Message);
                return null;

            }
            finally { client.Dispose(); }
        }

        /// <summary>
        /// Logs "Error: " plus the status name for any non-2xx code and returns the code unchanged.
        /// A 404, for example, logs "Error: NotFound" and returns NotFound, or throws from LogError
        /// when no handler is attached. 2xx codes such as 201 or 204 are not logged. Callers that
        /// compare with OK still treat them as "no data". A null response throws a
        /// NullReferenceException here.
        /// </summary>
        public HttpStatusCode HandleResponse(HttpResponseMessage response)
        {
            if (!response.IsSuccessStatusCode)
                LogError("Error: " + response.StatusCode.ToString());
            return response.StatusCode;
        }

        /// <summary>
        /// Fetches the full user type list. Returns null on transport failure and on any status
        /// other than 200, and the two cases cannot be told apart from the result.
        /// </summary>
        public IEnumerable<UserTypeView> GetUserTypes()
        {
            var response = GetAsyncResponse("api/UserType/");
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var userTypes = response.Content.ReadAsAsync<IEnumerable<UserTypeView>>().Result;
                return userTypes;
            }
            return null;
        }

        /// <summary>
        /// Same pattern as GetUserTypes against the user collection route.
        /// </summary>
        public IEnumerable<UserView> GetUsers()
        {
            var response = GetAsyncResponse("api/User/");
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var userViewList = response.Content.ReadAsAsync<IEnumerable<UserView>>().Result;
                return userViewList;
            }
            return null;
        }
        /// <summary>
        /// Appends guidId to the route exactly as given, with no escaping or format check. A null
        /// guidId produces the collection route "api/User/".
        /// </summary>
        public UserView GetUser(string guidId)
        {
            var response = GetAsyncResponse("api/User/" + guidId);
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var userView = response.Content.ReadAsAsync<UserView>().Result;
                return userView;
            }
            return null;
        }
        /// <summary>
        /// Connection probe. ServiceUnavailable stands in for "no response at all", so a real 503
        /// from the server and a transport failure return the same value.
        /// </summary>
        public HttpStatusCode GetConnectApi()
        {
            var response = GetAsyncResponse("api/ConnectApi/");
            if (response == null)
                return HttpStatusCode.ServiceUnavailable;
            return HandleResponse(response);
        }
        /// <summary>
        /// Same probe pattern as GetConnectApi, hitting a sub-route of ConnectApi with the
        /// configured credentials. Only the status code is returned.
        /// </summary>
        public HttpStatusCode AuthenticateAmiUser()
        {
            var response = GetAsyncResponse("api/ConnectApi/AuthenticateAmiUser");
            if (response == null)
                return HttpStatusCode.ServiceUnavailable;
            return HandleResponse(response);
        }
        /// <summary>
        /// Posts the change and returns only the status code. The response is disposed here, so no
        /// body is available to the caller. Transport errors are not caught and reach the caller as
        /// an AggregateException from .Result. The finally block still disposes the client.
        /// </summary>
        public HttpStatusCode PostChangeEmployeeViewHttpStatus(ChangeEmployeeView changeEmployeeView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/ChangeEmployee/", changeEmployeeView).Result;
                HttpStatusCode res = HandleResponse(result);
                result.Dispose();
                return res;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Same post as PostChangeEmployeeViewHttpStatus, but the response is handed back wrapped
        /// in a WebApiResponse after HandleResponse has logged any failure status. Ownership of the
        /// response passes to the caller.
        /// </summary>
        public WebApiResponse PostChangeEmployeeViewHttpResponse(ChangeEmployeeView changeEmployeeView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/ChangeEmployee/", changeEmployeeView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// WageEasy variant of the change-employee post, sent to its own WeChangeEmployee route.
        /// Errors and logging are handled the same way as in PostChangeEmployeeViewHttpResponse.
        /// </summary>
        public WebApiResponse PostWeChangeEmployeeViewHttpResponse(WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView changeEmployeeView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/WeChangeEmployee/", changeEmployeeView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Posts to the ChangeEmployeeImmediate route. Failure handling matches the other wrapped
        /// posts: transport errors propagate and status errors are logged through HandleResponse.
        /// </summary>
        public WebApiResponse PostChangeEmployeeImmediateViewHttpResponse(ChangeEmployeeImmediateView changeEmployeeImmediateView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/ChangeEmployeeImmediate/", changeEmployeeImmediateView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Unlike the typed getters, this passes the result of GetAsyncResponse straight into
        /// WebApiResponse without a null check. The caller gets the wrapper even for error
        /// statuses.
        /// </summary>
        public WebApiResponse GetChangeEmployeeByIdViewHttpResponse(int id)
        {
            var result = GetAsyncResponse(string.Format("api/ChangeEmployee/{0}", id));
            var apiResp = new WebApiResponse(result);
            HandleResponse(apiResp.Response);
            return apiResp;
        }
        /// <summary>
        /// Returns the record only on 200 OK; any other status, or no response, yields null.
        /// </summary>
        public ChangeEmployeeView GetChangeEmployeeById(int id)
        {
            var response = GetAsyncResponse(string.Format("api/ChangeEmployee/{0}", id));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var changeEmpVw = response.Content.ReadAsAsync<ChangeEmployeeView>().Result;
            return changeEmpVw;
        }
        /// <summary>
        /// WageEasy twin of GetChangeEmployeeById, reading from the WeChangeEmployee route.
        /// </summary>
        public WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView GetWeChangeEmployeeById(int id)
        {
            var response = GetAsyncResponse(string.Format("api/WeChangeEmployee/{0}", id));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var changeEmpVw = response.Content.ReadAsAsync<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView>().Result;
            return changeEmpVw;
        }
        /// <summary>
        /// Combines two queries into one list keyed by ChangeEmployeeId. First it takes the records
        /// from fromid onward, passing 0 as toId, and drops those whose ChangeStatus is exactly
        /// "Rejected" (case-sensitive). Then it appends records with the requested status whose id
        /// is not already present. Example: the first query gives ids 5, 6 (Rejected) and 7, and
        /// the status query gives 6 and 8; the result is 5, 7, 6, 8. Either query failing just
        /// leaves its part out, so the result is never null.
        /// </summary>
        public List<ChangeEmployeeView> GetChangeEmployeeByIdAndChangeStatus(int fromid, string changeStatus)
        {
            //get all records from fromid onwards
            var pendingList = GetChangeEmployeeByFromId(fromid, 0);
            List<ChangeEmployeeView> rList = new List<ChangeEmployeeView>();
            if (pendingList != null)
            {
                rList = pendingList.ToList();

                //remove rejected records
                for (var i = rList.Count - 1; i >= 0; i--)
                {
                    if (rList[i].ChangeStatus == "Rejected")
                        rList.Remove(rList[i]);
                }
            }
            //get all the records with the given change status
            var changeRecordList = GetChangeEmployeeByStatus(changeStatus);
            if (changeRecordList == null)
                return rList;
            List<ChangeEmployeeView> cList = changeRecordList.ToList();
            //merge the 2 list wo repeating
            foreach (ChangeEmployeeView cevMerge in cList)
            {
                // Checks against the growing rList, not the original one, so a duplicate id inside
                // the status list is also added only once. Each check scans the whole list, so the
                // merge costs the product of the two list sizes.
                bool exists = rList.Any(cev => cev.ChangeEmployeeId == cevMerge.ChangeEmployeeId);
                if (!exists)
                    rList.Add(cevMerge);
            }
            return rList;
        }

        /// <summary>
        /// Posts to a caller-given URL instead of ApiUrl. It builds its own HttpClient, so no Basic
        /// or Api-Key header, no proxy and no custom timeout are applied, leaving HttpClient's
        /// default of 100 seconds. Accept is set to JSON. Only an exactly empty apiUrl takes the
        /// early error branch; a null one reaches EndsWith before the try block and throws there.
        /// </summary>
        public WebApiResponse PostMCSClientConfigtoAuthDB(List<ClientServerConnectionView> clientServerConnectionViewList, string apiUrl)
        {
            if (apiUrl != string.Empty)
            {
                var client = new HttpClient();
                System.Net.ServicePointManager.DefaultConnectionLimit = 5000;
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;

                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                client.BaseAddress = new Uri(apiUrl.EndsWith("/") ? apiUrl : apiUrl + "/");
                try
                {
                    // Exceptions from the post and from HandleResponse are caught below and logged
                    // with the method name. The logged text is only the top-level exception
                    // message, not an unwrapped inner one.
                    var result = client.PostAsJsonAsync("api/ClientServerConnection/", clientServerConnectionViewList).Result;
                    var apiResp = new WebApiResponse(result);
                    HandleResponse(apiResp.Response);
                    return apiResp;
                }
                catch (Exception exc)
                {
                    LogError("PostMCSClientConfigtoAuthDB Unhandled error: " + exc.Message);
                    return null;
                }
                finally { client.Dispose(); client = null; }
            }
            else
            {
                LogError("PostMCSClientConfigtoAuthDB Unhandled error: apiUrl is Empty");
                return null;
            }
        }

        /// <summary>
        /// Sends fromId and the status as query values to the WeChangeEmployee route. The server's
        /// reply is read as a paged wrapper, and only its Items list is returned. The string is
        /// inserted as given, so its contents become part of the query.
        /// </summary>
        public List<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView> GetWeChangeEmployeeByIdAndChangeStatus(int fromId, string changeStatus)
        {
            var response = GetAsyncResponse(string.Format("api/WeChangeEmployee/?fromId={0}&changeEmployeeStatus={1}", fromId, changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Range query on the WeChangeEmployee route. Returns only the Items of the page the server
        /// sends back.
        /// </summary>
        public IEnumerable<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView> GetWeChangeEmployeeByFromId(int fromId, int toId)
        {
            var response = GetAsyncResponse(string.Format("api/WeChangeEmployee/?fromId={0}&toId={1}", fromId, toId));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Status-only query. The route has no slash before '?', unlike the fromId queries above.
        /// </summary>
        public IEnumerable<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView> GetWeChangeEmployeeByStatus(string changeStatus)
        {
            var response = GetAsyncResponse(string.Format("api/WeChangeEmployee?changeEmployeeStatus={0}", changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Builds the same URL as GetWeChangeEmployeeByIdAndChangeStatus, but returns the items as
        /// IEnumerable instead of List.
        /// </summary>
        public IEnumerable<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView> GetWeChangeEmployeeByFromIdAndStatus(int fromId, string status)
        {
            var response = GetAsyncResponse(string.Format("api/WeChangeEmployee/?fromId={0}&changeEmployeeStatus={1}", fromId, status));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.WageEasyViewModels.WeChangeEmployeeView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// No try/finally here. If the post throws, the client is not disposed on that path. On
        /// success it is disposed before the response is wrapped and checked; the body was already
        /// read by then.
        /// </summary>
        public WebApiResponse PostWeChangeEmployeeStatusUpdate(WebApiViewModels.WageEasyViewModels.WeChangeEmployeeStatusUpdateView update)
        {
            HttpClient client = GetClient();
                var result = client.PostAsJsonAsync("api/WeChangeEmployeeStatusUpdate/", update).Result;
                client.Dispose();
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
        }

        /// <summary>
        /// Range query used by GetChangeEmployeeByIdAndChangeStatus with toId 0. Returns null on
        /// failure, and that method then falls back to the status query alone.
        /// </summary>
        public IEnumerable<ChangeEmployeeView> GetChangeEmployeeByFromId(int fromId, int toId)
        {
            var response = GetAsyncResponse(string.Format("api/ChangeEmployee/?fromId={0}&toId={1}", fromId, toId));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<ChangeEmployeeView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Status query on the ChangeEmployee route. Null is returned for no response or any
        /// non-200 status.
        /// </summary>
        public IEnumerable<ChangeEmployeeView> GetChangeEmployeeByStatus(string changeStatus)
        {
            var response = GetAsyncResponse(string.Format("api/ChangeEmployee?changeEmployeeStatus={0}", changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<ChangeEmployeeView>>().Result;
            return pagedObject.Items;
        }
        /// <summary>
        /// Disposes the client right after the blocking post and before wrapping the result. The
        /// response content was read by PostAsJsonAsync and stays usable.
        /// </summary>
        public WebApiResponse PostLeavePlanningViewHttpResponse(LeavePlanningView leavePlanningView)
        {
            HttpClient client = GetClient();
            var result = client.PostAsJsonAsync("api/LeavePlanning/", leavePlanningView).Result;
            client.Dispose();
            var apiResp = new WebApiResponse(result);
            HandleResponse(apiResp.Response);
            return apiResp;
        }
        /// <summary>
        /// Single leave-planning record by numeric id. Returns null unless the status is 200.
        /// </summary>
        public LeavePlanningView GetLeavePlanningById(int id)
        {
            var response = GetAsyncResponse(string.Format("api/LeavePlanning/{0}", id));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lpVw = response.Content.ReadAsAsync<LeavePlanningView>().Result;
            return lpVw;
        }

        /// <summary>
        /// Range query on LeavePlanning. Only the Items of the returned paged wrapper come back.
        /// </summary>
        public IEnumerable<LeavePlanningView> GetLeavePlanningByFromId(int fromId, int toId)
        {
            var response = GetAsyncResponse(string.Format("api/LeavePlanning/?fromId={0}&toId={1}", fromId, toId));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LeavePlanningView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Uses the query key leavePlanningStatus. The parameter name changeStatus is only the
        /// local name.
        /// </summary>
        public IEnumerable<LeavePlanningView> GetLeavePlanningByStatus(string changeStatus)
        {
            var response = GetAsyncResponse(string.Format("api/LeavePlanning?leavePlanningStatus={0}", changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LeavePlanningView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Same dispose-then-wrap order as PostLeavePlanningViewHttpResponse. The client is
        /// released before HandleResponse runs.
        /// </summary>
        public WebApiResponse PostLeavePlanningStatusUpdate(LeavePlanningStatusUpdateView update)
        {
            HttpClient client = GetClient();
            var result = client.PostAsJsonAsync("api/LeavePlanningStatusUpdate/", update).Result;
            client.Dispose();
            var apiResp = new WebApiResponse(result);
            HandleResponse(apiResp.Response);
            return apiResp;
        }
        /// <summary>
        /// Wrapped post of a single leave application. Transport errors propagate from .Result, and
        /// the client is always disposed.
        /// </summary>
        public WebApiResponse PostLeaveApplicationViewHttpResponse(LeaveApplicationView leaveApplicationView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LeaveApplication/", leaveApplicationView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Passes the bools as "True"/"False", the default text that string.Format gives for bool.
        /// terminatedSince is written as "yyyy-MM-ddTHH:mm:ss", with no offset or time zone.
        /// Returns only the Items of the first page object, so paging metadata is dropped.
        /// </summary>
        public List<LeaveApplicationView> GetLeaveHistory(bool includeTerminated, DateTime terminatedSince, bool includePickedUp, int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveHistory/?includeTerminated={0}&terminatedSince={1}&includePickedUp={2}&page={3}&pageSize={4}", includeTerminated, terminatedSince.ToString("yyyy-MM-ddTHH:mm:ss"), includePickedUp, page, pageSize));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var viewList = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LeaveApplicationView>>().Result;
            return viewList.Items;
        }
        /// <summary>
        /// Posts a whole list in one request body. A failure status is logged once for the batch,
        /// not per item.
        /// </summary>
        public WebApiResponse PostLeaveHistoryViewHttpResponse(List<LeaveApplicationView> leaveHistoryViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LeaveHistory/", leaveHistoryViewList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Batch status update for leave history. Same wrapping and logging as
        /// PostLeaveHistoryViewHttpResponse.
        /// </summary>
        public WebApiResponse PostLeaveHistoryStatusHttpResponse(List<LeaveHistoryStatusUpdateView> leaveHistoryStatusUpdateViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LeaveHistoryStatusUpdate/", leaveHistoryStatusUpdateViewList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Single leave application by id. It follows the same null-on-failure rule as the other
        /// typed getters.
        /// </summary>
        public LeaveApplicationView GetLeaveApplicationById(int id)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveApplication/{0}", id));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lpVw = response.Content.ReadAsAsync<LeaveApplicationView>().Result;
            return lpVw;
        }

        /// <summary>
        /// Range query. Note the body is read as a paged wrapper, not as a plain list like the
        /// fromId and changeStatus query further down.
        /// </summary>
        public IEnumerable<LeaveApplicationView> GetLeaveApplicationByFromId(int fromId, int toId)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveApplication/?fromId={0}&toId={1}", fromId, toId));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LeaveApplicationView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Status query with the key changeStatus. This key differs from the ChangeEmployee and
        /// LeavePlanning status keys.
        /// </summary>
        public IEnumerable<LeaveApplicationView> GetLeaveApplicationByStatus(string changeStatus)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveApplication?changeStatus={0}", changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var pagedObject = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LeaveApplicationView>>().Result;
            return pagedObject.Items;
        }

        /// <summary>
        /// Declared async but contains no await, so the whole blocking request and deserialization
        /// run on the caller's thread before an already-completed Task is returned.
        /// </summary>
        public async Task<WebApiViewModels.PayrollViewModels.LeaveApplicationRefView> GetLeaveApplicationByRefID(string referenceNumber)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveApplication?referenceNumber={0}", referenceNumber));

            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lvcView = response.Content.ReadAsAsync<WebApiViewModels.PayrollViewModels.LeaveApplicationRefView>().Result;
            return lvcView;
        }

        /// <summary>
        /// Wrapped post of a status update. The caller reads success from the returned
        /// WebApiResponse.
        /// </summary>
        public WebApiResponse PostLeaveApplicationStatusUpdate(LeaveApplicationStatusUpdateView update)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LeaveApplicationStatusUpdate/", update).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Unlike GetLeaveApplicationByFromId, the body is expected to be a plain JSON array and is
        /// read directly as a List.
        /// </summary>
        public List<LeaveApplicationView> GetLeaveApplicationByIdAndChangeStatus(int fromId, string changeStatus)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveApplication?fromId={0}&changeStatus={1}", fromId, changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lvcView = response.Content.ReadAsAsync<List<LeaveApplicationView>>().Result;
            return lvcView;
        }
        /// <summary>
        /// With a non-empty idList, the ids go as a JSON array in a POST body to the same query
        /// URL. An empty list sends a plain GET instead. The paths fail differently: the POST is
        /// not wrapped in a catch, so transport errors throw an AggregateException, while the GET
        /// path logs and returns null. A null idList throws on Count.
        /// </summary>
        public List<LeaveApplicationView> GetLeaveApplicationByIdsAndChangeStatus(int fromId, string changeStatus, List<int> idList)
        {
            HttpResponseMessage response;
            if (idList.Count > 0)
            {
                HttpClient client = GetClient();
                try
                {
                    response = client.PostAsJsonAsync(string.Format("api/LeaveApplication?fromId={0}&changeStatus={1}", fromId, changeStatus), idList).Result;
                }
                finally
                {
                    // Disposing here leaves the response usable, because its body was fully read
                    // before PostAsJsonAsync completed.
                    client.Dispose();
                    client = null;
                }
            }
            else
                response = GetAsyncResponse(string.Format("api/LeaveApplication?fromId={0}&changeStatus={1}", fromId, changeStatus));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lvcView = response.Content.ReadAsAsync<List<LeaveApplicationView>>().Result;
            return lvcView;
        }
        /// <summary>
        /// Returns -1 for no response or a non-200 status. Callers have to treat -1 as "unknown",
        /// not as an id. On 200 the body is read as a bare JSON integer.
        /// </summary>
        public int GetMinLeaveApplicationIdBeforePurge(int purgeAftDays)
        {
            var response = GetAsyncResponse(string.Format("api/LeaveApplication?purgeAftDays={0}", purgeAftDays));
            if (response == null)
                return -1;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return -1;
            var min = response.Content.ReadAsAsync<int>().Result;
            return min;
        }
        /// <summary>
        /// Wrapped post of a MIF data status update. Logging and dispose behaviour match the other
        /// wrapped posts.
        /// </summary>
        public WebApiResponse PostMifDataStatusUpdate(MifDataStatusUpdateView update)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/MifDataStatusUpdate/", update).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Tries the post up to retryCount + 1 times, waiting 500 ms after each failed attempt,
        /// including the last. With retryCount 2, three attempts are made and up to 1.5 s is spent
        /// sleeping. A negative retryCount makes no attempt and returns null. The result is the
        /// last WebApiResponse received, which may be an earlier failed one if a later attempt
        /// threw.
        /// </summary>
        public WebApiResponse PostChangeEmployeeStatusUpdateWithRetries(ChangeEmployeeStatusUpdateView update, int retryCount)
        {
            WebApiResponse apiResp = null;
            bool success = false;
            int count = 0;
            while (!success && count <= retryCount)
            {
                try
                {
                    // A non-success status also passes through HandleResponse inside this call.
                    // Without an OnLogError handler that throws, lands in the catch below, and
                    // LogError there throws again, ending the loop early.
                    apiResp = PostChangeEmployeeStatusUpdate(update);
                    if (apiResp.IsSuccessStatusCode())
                        success = true;
                }
                catch (Exception exc)
                {
                    LogError("PostChangeEmployeeStatusUpdateWithRetries Unhandled error: " + exc.Message);
                }   
                if (success) {}
                else
                {
                    count++;                    
                    // Blocks the calling thread; there is no back-off growth, every wait is 500
                    // ms.
                    System.Threading.Thread.Sleep(500);
                }

            }
            return apiResp;
        }

        /// <summary>
        /// Single attempt used by the retry loop above. It can also be called directly when no
        /// retry is wanted.
        /// </summary>
        public WebApiResponse PostChangeEmployeeStatusUpdate(ChangeEmployeeStatusUpdateView update)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/ChangeEmployeeStatusUpdate/", update).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Wrapped post of an onboarding record. Transport errors propagate; status errors are
        /// logged.
        /// </summary>
        public WebApiResponse PostOnBoarding(OnBoardingView onBoardingView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/OnBoarding/", onBoardingView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Onboarding record by id, null unless 200.
        /// </summary>
        public OnBoardingView GetOnBoarding(int onBoardingId)
        {
            var response = GetAsyncResponse(string.Format("api/OnBoarding/{0}", onBoardingId));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lpVw = response.Content.ReadAsAsync<OnBoardingView>().Result;
            return lpVw;
        }
        /// <summary>
        /// Returns the raw response without calling HandleResponse, so failure statuses are not
        /// logged. The caller must check the status and owns the disposal of the response.
        /// </summary>
        public HttpResponseMessage AddUser(UserView user)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/User/", user).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Returns only the status code and disposes the response first. A non-success code is
        /// logged through HandleResponse.
        /// </summary>
        public HttpStatusCode DeleteUser(Guid guid)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.DeleteAsync("api/User/" + guid.ToString()).Result;
                HttpStatusCode res = HandleResponse(result);
                result.Dispose();
                return res;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Calls GetAsync directly instead of GetAsyncResponse, so transport errors are not caught
        /// or logged and reach the caller as an AggregateException. The raw response is returned
        /// unchecked.
        /// </summary>
        public HttpResponseMessage GetCurrrentLoginUser()
        {
            HttpClient client = GetClient();
            try { 
            var response = client.GetAsync("api/user/GetCurrentLoginUser").Result;
                return response;
            }
            finally { client.Dispose(); client = null; }
            }

        /// <summary>
        /// Wrapped post of a single lookup. Compare PostLookupViewListHttpResponse for the list
        /// route.
        /// </summary>
        public WebApiResponse PostLookupViewHttpResponse(LookupView lookupView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/Lookups/", lookupView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Posts the list to LookupList, a different route from the single-item Lookups post.
        /// </summary>
        public WebApiResponse PostLookupViewListHttpResponse(List<LookupView> lookupViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LookupList/", lookupViewList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Fire-and-forget version. It returns as soon as the post has started. The continuation
        /// disposes the client once the post finishes, whether it succeeded, failed or was
        /// cancelled. The response, its status and any error are not reported to the caller and are
        /// not logged.
        /// </summary>
        public void PostLookupViewListHttpResponseAsync(List<LookupView> lookupViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LookupList/", lookupViewList);
                // The client is passed as the continuation's state argument, so the continuation
                // holds its own reference. Clearing the local variable in the finally block
                // therefore does not affect the disposal.
                result.ContinueWith((posted, posting) => ((HttpClient)posting).Dispose(), client);
            }
            finally { client = null; }
        }
        /// <summary>
        /// Returns the whole paged wrapper, unlike many getters that keep only Items.
        /// </summary>
        public WebUtils.Utils.PagedObject<LookupView> GetLookups()
        {
            var response = GetAsyncResponse("api/Lookups/");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lookups = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LookupView>>().Result;
            return lookups;
        }

        /// <summary>
        /// Filters lookups by type, with the value inserted into the query as given.
        /// </summary>
        public WebUtils.Utils.PagedObject<LookupView> GetLookups(string type)
        {
            var response = GetAsyncResponse(String.Format("api/Lookups?Type={0}", type));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lookups = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LookupView>>().Result;
            return lookups;
        }


        /// <summary>
        /// Batch post of service info records. Logging and dispose follow the wrapped-post pattern.
        /// </summary>
        public WebApiResponse PostServiceInfoViewListHttpResponse(List<ServiceInfoView> serviceInfoList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/ServiceInfo/", serviceInfoList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// empCode is appended to the path as is, so a code containing '/' or '?' changes the route
        /// that is requested.
        /// </summary>
        public List<WebApiViewModels.PayrollViewModels.EmployeeLeaveView> GetEmpLeaveBalances(string empCode)
        {
            var response = GetAsyncResponse("api/EmployeeLeaveBalances/" + empCode);
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var leaveBalView = response.Content.ReadAsAsync<List<WebApiViewModels.PayrollViewModels.EmployeeLeaveView>>().Result;
            return leaveBalView;
        }

        /// <summary>
        /// Batch post of leave balance forecasts to the EmployeeLeaveBalances route.
        /// </summary>
        public WebApiResponse PostEmpLeaveBalancesListHttpResponse(List<WebApiViewModels.PayrollViewModels.EmployeeLeaveForecastView> employeeLeaveBalancesList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/EmployeeLeaveBalances/", employeeLeaveBalancesList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// SerInfo is a struct: it is declared without new and filled field by field. C# allows
        /// that only when every instance field is assigned before use, so the two empty strings
        /// form the complete default. That default is returned for no response or a non-200 status,
        /// never null.
        /// </summary>
        public SerInfo GetServiceInfos(string id)
        {
            SerInfo serInfo;
            serInfo.MinPayrollVer = string.Empty;
            serInfo.MinServiceVer = string.Empty;

            var response = GetAsyncResponse("api/ServiceInfo/" + id);
            if (response == null)
                return serInfo;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return serInfo;
            serInfo = response.Content.ReadAsAsync<SerInfo>().Result;
            return serInfo;
        }

        /// <summary>
        /// The only getter besides GetTestLeaveReason that passes a custom timeout through to
        /// GetClient. The default is again 2500 seconds.
        /// </summary>
        public IEnumerable<ServiceInfoView> GetServiceInfosByDb(string id, int timeoutSeconds = 2500)
        {
            var response = GetAsyncResponse("api/ServiceInfo/GetServiceInfoByDb/" + id, timeoutSeconds);
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var serInfos = response.Content.ReadAsAsync<IEnumerable<ServiceInfoView>>().Result;
            return serInfos;
        }

        /// <summary>
        /// The one truly asynchronous read: the request and the body read are both awaited. The raw
        /// JSON text is returned without deserializing. HandleResponse and LogError still run
        /// synchronously on whatever thread resumes after the await.
        /// </summary>
        public async Task<string> GetLiveEmployeeDetails(string empCode)
        {
            var response = await GetRealAsyncResponse(string.Format("api/EmployeeDetails/{0}", empCode));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var strLiveDetails = await response.Content.ReadAsStringAsync();
            return strLiveDetails;
        }

        /// <summary>
        /// Looks up a single lookup by type and code. Both values go into the query unescaped.
        /// </summary>
        public LookupView GetLookup(string type, string code)
        {
            var response = GetAsyncResponse(String.Format("api/Lookups?type={0}&code={1}", type, code));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lookup = response.Content.ReadAsAsync<LookupView>().Result;
            return lookup;
        }
        /// <summary>
        /// The caller must supply the timeout in seconds; there is no default here.
        /// </summary>
        public LookupView GetTestLeaveReason(int timeoutSeconds)
        {
            var response = GetAsyncResponse("api/TestLeaveReasons", timeoutSeconds);
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var leaveReason = response.Content.ReadAsAsync<LookupView>().Result;
            return leaveReason;
        }

        /// <summary>
        /// Full employee record by code; null unless the status is 200.
        /// </summary>
        public WebApiViewModels.PayrollViewModels.EmployeeView GetEmployeeDetails(string code)
        {
            var response = GetAsyncResponse(String.Format("api/EmployeeDetails/{0}", code));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var emp = response.Content.ReadAsAsync<WebApiViewModels.PayrollViewModels.EmployeeView>().Result;
            return emp;
        }

        /// <summary>
        /// Smaller basic employee view from its own route, with the same failure rule.
        /// </summary>
        public WebApiViewModels.PayrollViewModels.EmployeeBasicView GetEmployeeBasic(string code)
        {
            var response = GetAsyncResponse(String.Format("api/EmployeeBasic/{0}", code));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var empBasic = response.Content.ReadAsAsync<WebApiViewModels.PayrollViewModels.EmployeeBasicView>().Result;
            return empBasic;
        }

        /// <summary>
        /// Returns the whole paged wrapper, including any paging fields, not only its items.
        /// </summary>
        public WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView> GetChangedEmployees(int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/EmployeeDetails?page={0}&pageSize={1}", page, pageSize));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var objList = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView>>().Result;
            return objList;
        }

        /// <summary>
        /// changedSince uses the same second-precision format as GetLeaveHistory, with no time
        /// zone.
        /// </summary>
        public WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView> GetChangedEmployees(DateTime changedSince, bool includeTerminated, int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/EmployeeDetails?changedSince={0}&includeTerminated={1}&page={2}&pageSize={3}", changedSince.ToString("yyyy-MM-ddTHH:mm:ss"), includeTerminated, page, pageSize));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var objList = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView>>().Result;
            return objList;
        }
        /// <summary>
        /// Same request as the overload above, but failure throws instead of returning null. With
        /// no OnLogError handler, LogError throws first, so the "No response returned" message
        /// appears only when a handler is attached. A non-200 status throws "Response Not OK False:
        /// …" for a failing code, or "True" for a 2xx code other than 200.
        /// </summary>
        public WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView> GetChangedEmployeesThrowError(DateTime changedSince, bool includeTerminated, int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/EmployeeDetails?changedSince={0}&includeTerminated={1}&page={2}&pageSize={3}", changedSince.ToString("yyyy-MM-ddTHH:mm:ss"), includeTerminated, page, pageSize));
            if (response == null)
                throw new Exception("No response returned");
            if (HandleResponse(response) != HttpStatusCode.OK)
                throw new Exception("Response Not OK " + response.IsSuccessStatusCode + ": " + response.ReasonPhrase);
            var objList = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView>>().Result;
            return objList;
        }
        /// <summary>
        /// Paged read of all employees, optionally including those terminated since the given time.
        /// </summary>
        public WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView> GetAllEmployees(bool includeTerminated, DateTime terminatedSince, int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/EmployeeDetails?includeTerminated={0}&terminatedSince={1}&page={2}&pageSize={3}", includeTerminated, terminatedSince.ToString("yyyy-MM-ddTHH:mm:ss"), page, pageSize));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var objList = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.EmployeeView>>().Result;
            return objList;
        }


        /// <summary>
        /// Wrapped post of a MIF data record.
        /// </summary>
        public WebApiResponse PostMifDataViewHttpResponse(MifDataView mifDataViewView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/MifData/", mifDataViewView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Single MIF data record by id.
        /// </summary>
        public MifDataView GetMifDataById(int id)
        {
            var response = GetAsyncResponse(string.Format("api/MifData/{0}", id));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var mifView = response.Content.ReadAsAsync<MifDataView>().Result;
            return mifView;
        }

        /// <summary>
        /// Expects a plain JSON array of MIF records, not a paged wrapper.
        /// </summary>
        public List<MifDataView> GetMifDataByByStatus(string status)
        {
            var response = GetAsyncResponse(String.Format("api/MifData?mifDataStatus={0}", status));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var MifDataList = response.Content.ReadAsAsync<List<MifDataView>>().Result;
            return MifDataList;
        }

        /// <summary>
        /// Unfiltered MIF data list, read as a plain array.
        /// </summary>
        public IEnumerable<MifDataView> GetMifDataAll()
        {
            var response = GetAsyncResponse("api/MifData/");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var MifDataList = response.Content.ReadAsAsync<IEnumerable<MifDataView>>().Result;
            return MifDataList;
        }

        /// <summary>
        /// Raw-response post: no HandleResponse call, so the caller checks the status and disposes
        /// the response.
        /// </summary>
        public HttpResponseMessage AddNotification(NotificationView notification)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/Notification/", notification).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Returns the status code only; the response is disposed and any failure status is logged.
        /// </summary>
        public HttpStatusCode DeleteNotification(int id)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.DeleteAsync("api/Notification/" + id.ToString()).Result;
                HttpStatusCode res = HandleResponse(result);
                result.Dispose();
                return res;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Full notification list, null unless the status is 200.
        /// </summary>
        public IEnumerable<NotificationView> GetAllNotifications()
        {
            var response = GetAsyncResponse("api/Notification/");
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var notifications = response.Content.ReadAsAsync<IEnumerable<NotificationView>>().Result;
                return notifications;
            }
            return null;
        }

        /// <summary>
        /// Full customer list, read the same way as GetAllNotifications.
        /// </summary>
        public IEnumerable<CustomerView> GetAllCustomers()
        {
            var response = GetAsyncResponse("api/Customer/");
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var notifications = response.Content.ReadAsAsync<IEnumerable<CustomerView>>().Result;
                return notifications;
            }
            return null;
        }

        /// <summary>
        /// guid is appended as a string without format checking.
        /// </summary>
        public PayrollDatabaseView GetDbByGuid(string guid)
        {
            var response = GetAsyncResponse("api/database/" + guid);
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var dbView = response.Content.ReadAsAsync<PayrollDatabaseView>().Result;
                return dbView;
            }
            return null;
        }
        /// <summary>
        /// Sends db as JSON in a PUT body and returns the raw response unchecked and unlogged.
        /// </summary>
        public HttpResponseMessage PutDb(PayrollDatabaseView db)
        {
            HttpClient client = GetClient();//sends db in Http body
            try
            {
                var result = client.PutAsJsonAsync("api/Database/", db).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Customer by id string; null unless the status is 200.
        /// </summary>
        public CustomerView GetCustomer(string guidId)
        {
            var response = GetAsyncResponse("api/Customer/" + guidId);
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var customerView = response.Content.ReadAsAsync<CustomerView>().Result;
                return customerView;
            }
            return null;
        }
        /// <summary>
        /// Raw-response post of a new customer; the caller handles status and disposal.
        /// </summary>
        public HttpResponseMessage AddCustomer(CustomerView customer)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/Customer/", customer).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Status-only delete; the response is disposed before returning.
        /// </summary>
        public HttpStatusCode DeleteCustomer(Guid guid)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.DeleteAsync("api/Customer/" + guid.ToString()).Result;
                HttpStatusCode res = HandleResponse(result);
                result.Dispose();
                return res;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// PUT of an updated customer. The raw response is returned without logging.
        /// </summary>
        public HttpResponseMessage UpdateCustomer(CustomerView customer)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PutAsJsonAsync("api/Customer/", customer).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Despite the name, this sends a PUT to "api/Database" (no trailing slash), like PutDb.
        /// There is no try/finally, so a thrown request leaves the client undisposed.
        /// </summary>
        public HttpResponseMessage PostDatabaseUpdate(PayrollDatabaseView dbView)
        {
            HttpClient client = GetClient();
            var result = client.PutAsJsonAsync("api/Database", dbView).Result;
            client.Dispose();
            return result;
        }
        /// <summary>
        /// Raw, unfiltered session log request with no error catching. The caller parses and
        /// disposes the response.
        /// </summary>
        public HttpResponseMessage GetSessionLogResponseMsg()
        {
            HttpClient client = GetClient();
            try
            {
                var response = client.GetAsync("api/SessionLog").Result;
                return response;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Builds the query from only the filters given. Each part ends with '&amp;', and the final
        /// Substring drops the last character. With no filters, that character is the '?' and the
        /// route becomes "api/SessionLog". With page 2 alone, "api/SessionLog?page=2&amp;" becomes
        /// "api/SessionLog?page=2". Only userName and payrollDbToken are escaped. The dates use
        /// "yyyy-MM-dd" without a time, and page values are plain integers.
        /// </summary>
        public WebUtils.Utils.PagedObject<WebApiViewModels.ViewModels.SessionLogView> GetSessionLogView(string userName, string payrollDbToken, DateTime? fromDate, DateTime? toDate, int? page, int? pageSize, bool errorsOnly = false)
        {
            string queryString = "api/SessionLog?";
            if (fromDate != null)
            {
                queryString += "fromDate=" + ((DateTime)fromDate).ToString("yyyy-MM-dd") + "&";
            }
            if (toDate != null)
            {
                queryString += "toDate=" + ((DateTime)toDate).ToString("yyyy-MM-dd") + "&";
            }
            if (!String.IsNullOrEmpty(userName))
            {
                queryString += "userName=" + Uri.EscapeDataString(userName) + "&";
            }
            if (!String.IsNullOrEmpty(payrollDbToken))
            {
                queryString += "payrollDbToken=" + Uri.EscapeDataString(payrollDbToken) + "&";
            }                
            if (page != null)
            {
                queryString += "page=" + page + "&";
            }
            if (pageSize != null)
            {
                queryString += "pageSize=" + pageSize + "&";
            }
            if (errorsOnly)
            {
                queryString += "errorsOnly=true&";
            }

            queryString = queryString.Substring(0, queryString.Length - 1);
            var response = GetAsyncResponse(queryString);
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            // The body is read as text and parsed with Newtonsoft.Json directly, instead of
            // ReadAsAsync. The result is the same paged wrapper type the other getters use.
            var result = response.Content.ReadAsStringAsync().Result;
            var viewList = Newtonsoft.Json.JsonConvert.DeserializeObject<WebUtils.Utils.PagedObject<WebApiViewModels.ViewModels.SessionLogView>>(result);
            return viewList;
        }

        /// <summary>
        /// Wrapped post of a version record.
        /// </summary>
        public WebApiResponse AddVersion(VersionView version)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/Version/", version).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Reads a version by id from the GetVersion sub-route.
        /// </summary>
        public VersionView GetVersionByGiveId(int id)
        {
            var response = GetAsyncResponse(string.Format("api/Version/GetVersion/{0}", id));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var versionView = response.Content.ReadAsAsync<VersionView>().Result;
            return versionView;
        }
        /// <summary>
        /// Expects a plain JSON array of versions.
        /// </summary>
        public List<VersionView> GetVersions()
        {
            var response = GetAsyncResponse("api/Version/");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var versionViewList = response.Content.ReadAsAsync<List<VersionView>>().Result;
            return versionViewList;
        }
        /// <summary>
        /// Reads the single latest version; null unless the status is 200.
        /// </summary>
        public VersionView GetLatestVersion()
        {
            var response = GetAsyncResponse("api/Version/GetLatestVersion/");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var versionView = response.Content.ReadAsAsync<VersionView>().Result;
            return versionView;
        }

        /// <summary>
        /// periodEndDate is sent as a date only ("yyyy-MM-dd"). The body is parsed with
        /// Newtonsoft.Json from the text.
        /// </summary>
        public WebApiViewModels.PayrollViewModels.PayAdvicePDFView GetPayAdvicePDF(string empCode, DateTime periodEndDate, int payAdvicePDFId)
        {
            var response = GetAsyncResponse(string.Format("api/PayAdvicePDF?empCode={0}&periodEndDate={1}&payAdvicePDFId={2}", empCode, periodEndDate.ToString("yyyy-MM-dd"), payAdvicePDFId));
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var returnString = response.Content.ReadAsStringAsync().Result;
            return Newtonsoft.Json.JsonConvert.DeserializeObject<WebApiViewModels.PayrollViewModels.PayAdvicePDFView>(returnString);
        }
        /// <summary>
        /// Passes the raw result to HandleResponse, where the other wrapped posts pass
        /// apiResp.Response.
        /// </summary>
        public WebApiResponse PostPayAdvicePdfwHttpResponse(WebApiViewModels.PayrollViewModels.PayAdvicePDFView payAdvicePDFView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/PayAdvicePDF/", payAdvicePDFView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(result);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Wrapped post of the leave reason list.
        /// </summary>
        public WebApiResponse PostLeaveReasonViewListHttpResponse(List<LeaveReasonView> leaveReasonViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LeaveReasons/", leaveReasonViewList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Fire-and-forget twin of PostLeaveReasonViewListHttpResponse. The continuation disposes
        /// the client once the post finishes, and the outcome is not reported or logged.
        /// </summary>
        public void PostLeaveReasonViewListHttpResponseAsync(List<LeaveReasonView> leaveReasonViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/LeaveReasons/", leaveReasonViewList);
                result.ContinueWith((posted, posting) => ((HttpClient)posting).Dispose(), client);
            }
            finally { client = null; }
        }
        /// <summary>
        /// Returns the whole paged wrapper of leave reasons.
        /// </summary>
        public WebUtils.Utils.PagedObject<LeaveReasonView> GetLeaveReasons()
        {
            var response = GetAsyncResponse("api/LeaveReasons/");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var lveRsnList = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<LeaveReasonView>>().Result;
            return lveRsnList;
        }
        /// <summary>
        /// Batch post of user-defined field definitions.
        /// </summary>
        public WebApiResponse PostUserDefinedFieldViewListHttpResponse(List<UserDefinedFieldView> userDefinedFieldViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/UserDefinedField/", userDefinedFieldViewList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Reads the user-defined field list as a plain JSON array.
        /// </summary>
        public List<UserDefinedFieldView> GetUserDefinedFieldList()
        {
            var response = GetAsyncResponse("api/UserDefinedField");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var userDefinedFieldViewList = response.Content.ReadAsAsync<List<UserDefinedFieldView>>().Result;
            return userDefinedFieldViewList;
        }

        /// <summary>
        /// Batch post of pay frequencies.
        /// </summary>
        public WebApiResponse PostPayFrequencyViewListHttpResponse(List<PayFrequencyView> payFrequencyViewList)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/PayFrequency/", payFrequencyViewList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Reads the pay frequency list as a plain JSON array.
        /// </summary>
        public List<PayFrequencyView> GetPayFrequencyList()
        {
            var response = GetAsyncResponse("api/PayFrequency");
            if (response == null)
                return null;
            if (HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var payFrequencyViewList = response.Content.ReadAsAsync<List<PayFrequencyView>>().Result;
            return payFrequencyViewList;
        }

        /// <summary>
        /// Posts the given object as the JSON body and optionally overrides the timeout. A value of
        /// -1 or less keeps GetClient's default of 2500 s, while 30, for example, gives 30 s.
        /// HttpClient rejects a zero timeout with ArgumentOutOfRangeException. It also forbids
        /// changing Timeout after a request has started, so the override must stay before the post.
        /// </summary>
        public WebApiResponse PostTimeoutTestHttpResponse(object seconds, int timeout)
        {
            var client = GetClient();
            try
            {
                if (timeout > -1)
                    client.Timeout = TimeSpan.FromSeconds(timeout);
                var result = client.PostAsJsonAsync("api/TimeoutTest/", seconds).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Raw-response post of an employee list to EmployeeDetails, with no status logging.
        /// </summary>
        public HttpResponseMessage PostEmployeeListHttpResponse(List<WebApiViewModels.PayrollViewModels.EmployeeView> empList)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/EmployeeDetails/", empList).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Same route and body as PostEmployeeListHttpResponse, but the result is wrapped and a
        /// failure status is logged.
        /// </summary>
        public WebApiResponse PostWeEmployeeListHttpResponse(List<WebApiViewModels.PayrollViewModels.EmployeeView> empList)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/EmployeeDetails/", empList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); }
        }
        /// <summary>
        /// Sends the public holiday list to the PublicHolidays route. The raw response is returned
        /// unchecked.
        /// </summary>
        public HttpResponseMessage PostEmployeeWorkdaysHttpResponse(List<PublicHolidayView> publicHolidaysView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/PublicHolidays/", publicHolidaysView).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Raw-response post of work patterns.
        /// </summary>
        public HttpResponseMessage PostWorkPatternHttpResponse(List<WorkPatternView> workPatternView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/WorkPatterns/", workPatternView).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Raw-response post of employee work pattern assignments.
        /// </summary>
        public HttpResponseMessage PostEmployeeWorkPatternHttpResponse(List<EmployeeWorkPatternView> empWorkPatternView)
        {
            HttpClient client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/EmployeeWorkPatterns/", empWorkPatternView).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Throws instead of returning null, as GetChangedEmployeesThrowError does. The same rule
        /// about LogError throwing first without a handler applies.
        /// </summary>
        public List<PublicHolidayView> GetPublicHolidays()
        {
            var response = GetAsyncResponse("api/PublicHolidays/");
            if (response == null)
                throw new Exception("No response returned");
            if (HandleResponse(response) != HttpStatusCode.OK)
                throw new Exception("Response Not OK " + response.IsSuccessStatusCode + ": " + response.ReasonPhrase);
            var publicHolidayList = response.Content.ReadAsAsync<List<PublicHolidayView>>().Result;
            return publicHolidayList;
        }
        /// <summary>
        /// Wrapped post of a timesheet batch header.
        /// </summary>
        public WebApiResponse PostTimesheetBatchViewHttpResponse(TimesheetBatchView timesheetBatchView)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/TimesheetBatch/", timesheetBatchView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Posts a list of timesheet employees in one body.
        /// PostTimesheetEmployeeViewHttpResponseView sends a single item to the same route.
        /// </summary>
        public WebApiResponse PostTimesheetEmployeeViewHttpResponse(IList<TimesheetEmployeeView> timesheetEmployeeList)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/TimesheetEmployee/", timesheetEmployeeList).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Single-item post to the TimesheetEmployee route used by the list version above.
        /// </summary>
        public WebApiResponse PostTimesheetEmployeeViewHttpResponseView(TimesheetEmployeeView timesheetEmployeeView)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/TimesheetEmployee/", timesheetEmployeeView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Wrapped post of a batch status update.
        /// </summary>
        public WebApiResponse PostTimesheetStatusUpdateViewHttpResponseView(TimesheetBatchStatusUpdateView timesheetBatchStatusUpdateView)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/TimesheetBatchStatusUpdate/", timesheetBatchStatusUpdateView).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// string.Format writes a null batchId or externalBatchId as an empty value, so the query
        /// carries "batchId=&amp;…". Only the Items of the returned page are kept.
        /// </summary>
        public List<TimesheetEmployeeView> GetTimesheetEmployeesByBatch(int? batchId, string externalBatchId, int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/TimesheetEmployee?batchId={0}&externalBatchId={1}&page={2}&pageSize={3}", batchId, externalBatchId, page, pageSize));
            if (response == null)
                return null;
            if (HandleResponse(response) == HttpStatusCode.OK)
            {
                var lst = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.ViewModels.TimesheetEmployeeView>>().Result;
                return lst.Items;
            }
            return null;
        }

        /// <summary>
        /// Raw-response post of the team list.
        /// </summary>
        public HttpResponseMessage PostTeamsListHttpResponse(List<WebApiViewModels.ViewModels.TeamView> teamsList)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/Team/", teamsList).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }

        /// <summary>
        /// Raw-response post of a payment summary PDF view.
        /// </summary>
        public HttpResponseMessage PostPaymentSummaryHttpResponse(WebApiViewModels.PayrollViewModels.PaymentSummaryPDFView paymentSummaryPDFView)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/PaymentSummaryPDF/", paymentSummaryPDFView).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }

        }
        /// <summary>
        /// Calls GetAsync directly, so transport errors are not caught and reach the caller as an
        /// AggregateException. The same year is sent as both financial-year bounds. The request is
        /// fixed to page 1 with page size 10, so only that page's items are returned.
        /// </summary>
        public List<WebApiViewModels.PayrollViewModels.PaymentSummaryPDFView> GetPaymentSummaryListHttp(string empCode, int year)
        {
            var client = GetClient();
            try
            {
                var response = client.GetAsync(string.Format("api/PaymentSummaryData?financialYearFrom={0}&financialYearTo={1}&empCode={2}&page=1&pageSize=10", year, year, empCode)).Result;
                if (response == null)
                    return null;
                if (HandleResponse(response) == HttpStatusCode.OK)
                {
                    var data = response.Content.ReadAsAsync<WebUtils.Utils.PagedObject<WebApiViewModels.PayrollViewModels.PaymentSummaryPDFView>>().Result;
                    return data.Items;
                }
                return null;
            }
            finally { client.Dispose(); }
        }

        /// <summary>
        /// Direct GetAsync like the list version above. The body is read before the client is
        /// disposed in finally.
        /// </summary>
        public WebApiViewModels.PayrollViewModels.PaymentSummaryPDFView GetPaymentSummaryPDF(string empCode, int year, string type)
        {
            var client = GetClient();
            try
            {
                var response = client.GetAsync(string.Format("api/PaymentSummaryPDF?empCode={0}&financialYear={1}&type={2}", empCode, year, type)).Result;
                if (response == null)
                    return null;
                if (HandleResponse(response) == HttpStatusCode.OK)
                {
                    var data = response.Content.ReadAsAsync<WebApiViewModels.PayrollViewModels.PaymentSummaryPDFView>().Result;
                    return data;
                }
                return null;
            }
            finally { client.Dispose(); }
        }
        /// <summary>
        /// Raw-response post of membership records.
        /// </summary>
        public HttpResponseMessage PostEmpMembershipListHttpResponse(List<WebApiViewModels.ViewModels.MembershipView> teamsList)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/Membership/", teamsList).Result;
                return result;
            }
            finally { client.Dispose(); client = null; }
        }
        /// <summary>
        /// Posts the updates as one list to the PostList action on the status update route.
        /// </summary>
        public WebApiResponse PostAnnualisedSalImportHeaderStatusUpdate(IEnumerable<AnnualisedSalImportHeaderStatusUpdateView> annualisedSalImportHeaderStatusUpdateViews)
        {
            var client = GetClient();
            try
            {
                var result = client.PostAsJsonAsync("api/AnnualisedSalImportHeaderStatusUpdate/PostList", annualisedSalImportHeaderStatusUpdateViews).Result;
                var apiResp = new WebApiResponse(result);
                HandleResponse(apiResp.Response);
                return apiResp;
            }
            finally { client.Dispose(); }
        }
        /// <summary>
        /// The || short-circuits, so HandleResponse runs only for a non-null response. Unlike the
        /// other paged getters, the whole PagedObjectForDeserialize is returned rather than its
        /// items.
        /// </summary>
        public WebUtils.Utils.PagedObjectForDeserialize<AnnualisedSalImportHeaderView> GetAnnualisedSalImportHeasderByMaxIdAndChangeStatus(int fromId, string annualisedSalImportHeaderStatus, int page, int pageSize)
        {
            var response = GetAsyncResponse(string.Format("api/AnnualisedSalImportHeader/GetAnnualisedSalImportHeasderByMaxIdAndChangeStatus?fromId={0}&annualisedSalImportHeaderStatus={1}&page={2}&pageSize={3}", fromId, annualisedSalImportHeaderStatus, page, pageSize));
            if (response == null || HandleResponse(response) != HttpStatusCode.OK)
                return null;
            var asiRecords = response.Content.ReadAsAsync<WebUtils.Utils.PagedObjectForDeserialize<AnnualisedSalImportHeaderView>>().Result;
            return asiRecords;
        }

    }
}
