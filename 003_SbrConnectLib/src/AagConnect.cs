/*
 * Obtains an authorisation token for a remote lodgement service and uses it to submit and query
 * batch payloads over HTTPS. AagAuthentication.GetToken reads a stored token from the Meridian
 * database. It then requests a first-time token, requests a refreshed one, or reuses the stored
 * one, and writes any newly obtained token back encrypted. AagConnect holds the base request URI
 * and makes the HTTP calls through one static HttpClient shared by every instance. Callers get a
 * token from GetToken first and pass it to DoLodge or DoQueryResult, which send it in the
 * authorizationtoken header.
 */
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using ClientServicesConfigLib;
using MeridianConnectLib;
using MeridianConnectLib.Managers;
using SbrConnectUtilsLib;

namespace SbrConnectLib
{
    internal static class AagAuthentication
    {
        /// <summary>
        /// Only parses the JWT to read its claims. The exp claim is seconds since the Unix epoch
        /// and is converted to a UTC DateTime. Returns null when exp is absent or not an integer,
        /// and throws when the string is not a readable JWT.
        /// </summary>
        private static DateTime? GetTokenExpiry(string token)
        {
            var jwtHandler = new JwtSecurityTokenHandler();
            if (!jwtHandler.CanReadToken(token)) throw new Exception("Invalid token");
            var jwtToken = jwtHandler.ReadJwtToken(token);

            var expClaim = jwtToken.Claims.FirstOrDefault(claim => claim.Type == "exp");
            if (expClaim != null && long.TryParse(expClaim.Value, out var expUnixTime))
            {
                return DateTimeOffset.FromUnixTimeSeconds(expUnixTime).UtcDateTime;
            }
            return null;
        }

        /// <summary>
        /// True when expiry has passed or falls within 15 minutes of now. For example, an exp 10
        /// minutes ahead gives true and one 20 minutes ahead gives false. A token with no usable
        /// expiry throws rather than being treated as fresh.
        /// </summary>
        private static bool TokenNeedsRefreshing(string token)
        {
            var expTime = GetTokenExpiry(token);

            if (expTime != null)
            {
                DateTime tokenExpiry = (DateTime)expTime;
                return tokenExpiry <= DateTime.UtcNow.AddMinutes(15);
            }
            else
            {
                throw new Exception("Invalid token.  Couldn't retrieve expiry date.");
            }
        }

        /// <summary>
        /// Blocks on the async call. A State of 0 counts as success and UserIdentifier is taken as
        /// the token; any other State throws with the service's message.
        /// </summary>
        private static string GetFirstTimeToken(AagConnect aagc, string id1, string id2, string id3, string id4)
        {
            string returnValue;
            AagAuthTokenResponse response = aagc.DoGetFirstTimeToken(id1, id2, id3, id4).GetAwaiter().GetResult();
            if (response.State == 0)
            {
                returnValue = response.UserIdentifier;
            }
            else
            {
                throw new Exception("Couldn't retrieve first time token - " + response.Message);
            }
            return returnValue;
        }
    
        /// <summary>
        /// Same success rule as the first-time request, but the existing token goes to the service
        /// so it can issue a replacement.
        /// </summary>
        private static string GetRefreshedToken(AagConnect aagc, string currentToken, string id1, string id2, string id3, string id4)
        {
            string returnValue;
            AagAuthTokenResponse response = aagc.DoGetRefreshedToken(currentToken, id1, id2, id3, id4).GetAwaiter().GetResult();
            if (response.State == 0)
            {
                returnValue = response.UserIdentifier;
            }
            else
            {
                throw new Exception("Couldn't retrieve refreshed token - " + response.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// Any failure inside is rethrown as UnauthorizedAccessException carrying only the original
        /// message, including database reads, decryption, HTTP errors, an unreadable token, a
        /// non-zero State or an empty result. Only DbType "Meridian" has storage. For any other
        /// value nothing is read or saved, so every call requests a first-time token.
        /// </summary>
        public static string  GetToken(SuperChoiceParameters superChoiceParams)
        {
            AagConnect aagc = new AagConnect(superChoiceParams.RequestURI);
            
            string userIdentifier = "";

            AagDbManager aagDbMgr = null;
            MeridianDbContext dbContext;

            try
            {
                // Get current user identifier using stored token and refresh it if necessary
                switch (superChoiceParams.DbType)
                {
                    // nameof yields the enum member's name as text, so DbType must match that
                    // spelling exactly to select this branch.
                    case nameof(DbTypeEnum.Meridian):
                        dbContext = new MeridianDbContext() { CommonServerName = superChoiceParams.CmnDbServerName, CommonDatabaseName = superChoiceParams.CmnDbName, CommonUserName = superChoiceParams.CmnDbUserName, CommonPassword = superChoiceParams.CmnDbPassword };
                        aagDbMgr = new AagDbManager(dbContext);
                        // The stored value is Base64-decoded and decrypted, the reverse of
                        // EncryptAndBase64 used when saving below.
                        userIdentifier = AagCrypt.Base64AndDecrypt(aagDbMgr.GetAagToken());
                        break;
                }

                // Starts true so that both request branches lead to a save; only the reuse branch
                // clears it, which avoids rewriting an unchanged token.
                bool tokenRefreshed = true;
                if (userIdentifier.Length == 0)
                {
                    // If we don't currently have a token then ask for a new one
                    userIdentifier = GetFirstTimeToken(aagc, superChoiceParams.id1, superChoiceParams.id2, superChoiceParams.id3, AagCrypt.HashAndHex(superChoiceParams.id4));
                }
                else if (TokenNeedsRefreshing(userIdentifier))
                {
                    // If the current token exists and is within 15 minutes of expiry then ask for a refreshed token
                    userIdentifier = GetRefreshedToken(aagc, userIdentifier, superChoiceParams.id1, superChoiceParams.id2, superChoiceParams.id3, AagCrypt.HashAndHex(superChoiceParams.id4));
                }
                else
                {
                    tokenRefreshed = false;
                }

                if (tokenRefreshed)
                {
                    // Store the new token ready for next time
                    switch (superChoiceParams.DbType)
                    {
                        case nameof(DbTypeEnum.Meridian):
                            aagDbMgr.SetAagToken(AagCrypt.EncryptAndBase64(userIdentifier));
                            break;
                    }
                }
                // Catches a service reply with State 0 but an empty identifier. Because it is
                // thrown inside the try, it too surfaces as UnauthorizedAccessException.
                if (userIdentifier.Length == 0)
                {
                    throw new Exception("Token empty.");
                }
            }
            catch (Exception ex)
            {
                // The original exception type and stack are not kept; only its message text is
                // passed on.
                throw new UnauthorizedAccessException("Unable to retrieve authorisation token: " + ex.Message);
            }
            finally
            {
                switch (superChoiceParams.DbType)
                {
                    case nameof(DbTypeEnum.Meridian):
                        // The null-conditional call covers failures that happen before the manager
                        // has been constructed.
                        aagDbMgr?.Dispose();
                        break;
                }
            }

            return userIdentifier;
        }
    }

    public class AagConnect
    {

        /// <summary>
        /// Static, so every AagConnect instance and call shares this handler. It limits connections
        /// to TLS 1.2 and 1.3.
        /// </summary>
        private static readonly HttpClientHandler clientHandler = new HttpClientHandler
        {
            SslProtocols = System.Security.Authentication.SslProtocols.Tls12 | System.Security.Authentication.SslProtocols.Tls13,
            ServerCertificateCustomValidationCallback = ValidateServerCertificateCallback
        };

        /// <summary>
        /// A single client serves all requests. Per-call headers are therefore set on each
        /// HttpRequestMessage rather than on the shared client.
        /// </summary>
        private static readonly HttpClient client = new HttpClient(clientHandler);

        /// <summary>
        /// These suffixes are appended to RequestUri by plain concatenation, so the configured URI
        /// has to end with its own '/' separator.
        /// </summary>
        private const string UriSuffixBatchLodge = "batch-lodge";
        private const string UriSuffixAuth = "user-auth/onboard";

        private readonly string RequestUri;

        public AagConnect(String requestUri)
        {
            RequestUri = requestUri;
        }

        /// <summary>
        /// Accepts the server certificate only when the platform's chain and name checks reported
        /// no policy errors.
        /// </summary>
        private static bool ValidateServerCertificateCallback(object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors errors)
        {
            return errors == SslPolicyErrors.None;
        }

        /// <summary>
        /// Keys are checked in a fixed order: result, then code, then message.
        /// {"result":"Failed","code":5} returns null because result wins before code is looked at.
        /// {"message":"Forbidden"} also returns null. Text that is not a JSON object makes
        /// JObject.Parse throw.
        /// </summary>
        private static object ParseJsonResponse(string jsonResponse)
        {
            if (jsonResponse == null)
                return null;
            var responseObject = JObject.Parse(jsonResponse);
            if (responseObject.ContainsKey("result"))
            {
                if (responseObject["result"].ToString() == "Success")
                    return responseObject.ToObject<BatchLodgeResponseSuccess>();
                return null;
            }

            if (responseObject.ContainsKey("code"))
            {
                return responseObject.ToObject<BatchLodgeResponseError>();
            }
            if (responseObject.ContainsKey("message"))
            {
                if (responseObject["message"].ToString() == "Unauthorized")
                {
                    return responseObject.ToObject<BatchLodgeResponseUnauthorised>();
                }
                return null;
            }
            return null;
        }

        /// <summary>
        /// Posts the payload and maps the parsed reply onto a BatchLodgeResult. Connection failures
        /// propagate to the caller instead of being recorded in the result.
        /// </summary>
        public async Task<BatchLodgeResult> DoLodge(string jsonPayloadString, string aagToken)
        {
            var batchLodgeResult = new BatchLodgeResult();

            var request = new HttpRequestMessage(HttpMethod.Post, RequestUri + UriSuffixBatchLodge);
            request.Headers.Add("authorizationtoken", aagToken);
            request.Headers.Add("x-rkn-loglevel", "Verbose");
            request.Headers.Add("x-rkn-correlation-id", "1");

            request.Content = new StringContent(jsonPayloadString, Encoding.UTF8, "application/json");
      
            var response = await client.SendAsync(request);         // This may throw an exception if it's unable to make the connection 
            var responseContent = await response.Content.ReadAsStringAsync();
            batchLodgeResult.BatchLodgeResponse = ParseJsonResponse(responseContent);
      

            // On success, ErrorMessage holds a status text rather than an error, and the status
            // becomes AwaitingResponse.
            if (batchLodgeResult.BatchLodgeResponse is BatchLodgeResponseSuccess)
            {
                batchLodgeResult.ErrorMessage = "Submission Initiated";
                batchLodgeResult.ResponsePayload = responseContent;
                batchLodgeResult.SuccessfulInteraction = true;
                batchLodgeResult.Status = AagEnums.AagPayloadStatus.AwaitingResponse;
            }
            else
            {
                if (batchLodgeResult.BatchLodgeResponse is BatchLodgeResponseUnauthorised batchLodgeResponseUnauthorised)
                {
                    batchLodgeResult.ErrorMessage = batchLodgeResponseUnauthorised.Message;
                    batchLodgeResult.ResponsePayload = responseContent;
                    batchLodgeResult.SuccessfulInteraction = false;
                    batchLodgeResult.Status = AagEnums.AagPayloadStatus.ErrorResponse;
                }
                else if (batchLodgeResult.BatchLodgeResponse is BatchLodgeResponseError batchLodgeResponseError)
                {
                   // Error code 3 is recorded as Failed with no message or payload kept. Every
                   // other code becomes ErrorResponse with the service's message and the raw body.
                   if (batchLodgeResponseError.Code == 3)
                   {
                       batchLodgeResult.ErrorMessage = null;
                       batchLodgeResult.ResponsePayload = null;
                       batchLodgeResult.SuccessfulInteraction = false;
                       batchLodgeResult.Status = AagEnums.AagPayloadStatus.Failed;
                   }
                   else
                   {
                       batchLodgeResult.ErrorMessage = batchLodgeResponseError.Message;
                       batchLodgeResult.ResponsePayload = responseContent;
                       batchLodgeResult.SuccessfulInteraction = false;
                       batchLodgeResult.Status = AagEnums.AagPayloadStatus.ErrorResponse;
                   }
                }
                else
                {
                    // The HTTP status is only checked when the body matched none of the known
                    // shapes. A non-2xx status throws HttpRequestException, while a 2xx status
                    // falls through to "Unknown payload returned".
                    response.EnsureSuccessStatusCode();
                    batchLodgeResult.ErrorMessage = "Unknown payload returned";
                    batchLodgeResult.ResponsePayload = responseContent;
                    batchLodgeResult.SuccessfulInteraction = false;
                    batchLodgeResult.Status = AagEnums.AagPayloadStatus.ErrorResponse;
                }
            }
            return batchLodgeResult;

        }
 
    /// <summary>
    /// Unlike DoLodge, a non-2xx status throws here before the body is read. requestID is appended
    /// to the query string as given.
    /// </summary>
    public async Task<BatchLodgeQueryResult> DoQueryResult(string requestID, string aagToken)
    {


        var request = new HttpRequestMessage(HttpMethod.Get, RequestUri + "batch-lodge?requestId=" + requestID);
        request.Headers.Add("authorizationtoken", aagToken);
        request.Headers.Add("x-rkn-loglevel", "Verbose");
        request.Headers.Add("x-rkn-correlation-id", "1");

        var response = await client.SendAsync(request);         
        response.EnsureSuccessStatusCode();
        var responseContent = await response.Content.ReadAsStringAsync();
        BatchLodgeQueryResponse batchLodgeQueryResponse = JsonConvert.DeserializeObject<BatchLodgeQueryResponse>(responseContent);
        var batchLodgeQueryResult = new BatchLodgeQueryResult(batchLodgeQueryResponse) { ResponsePayload = responseContent };
        // SuccessfulInteraction only reflects whether deserialization produced an object; a body
        // of "null" yields false.
        batchLodgeQueryResult.SuccessfulInteraction = batchLodgeQueryResult.BatchLodgeQueryResponse != null;
        return batchLodgeQueryResult;

    }
        

        /// <summary>
        /// Uses packetType 6 and sends no authorization header. tertiaryData joins the four ids
        /// with commas, so "a","b","c","d" becomes "a,b,c,d".
        /// </summary>
        public async Task<AagAuthTokenResponse> DoGetFirstTimeToken(string id1, string id2, string id3, string id4)
        {
            AagAuthTokenRequest requestPayloadJson = new AagAuthTokenRequest()
            {
                packetType = 6,
                tertiaryData = id1 + "," + id2 + "," + id3 + "," + id4
            };

            // Strips any CRLF pairs from the serialized text before it is sent.
            string requestPayload = JsonConvert.SerializeObject(requestPayloadJson).Replace("\r\n", "");
            var request = new HttpRequestMessage(HttpMethod.Post, RequestUri + UriSuffixAuth);
            request.Content = new StringContent(requestPayload, Encoding.UTF8, "application/json");

            var response = await client.SendAsync(request);         
            response.EnsureSuccessStatusCode();
            var responseContent = await response.Content.ReadAsStringAsync();
            // Returns the reply whatever its State; GetFirstTimeToken decides whether it counts as
            // success.
            AagAuthTokenResponse aagAuthResponse = JsonConvert.DeserializeObject<AagAuthTokenResponse>(responseContent);
            return aagAuthResponse;
        }

        /// <summary>
        /// Differs from the first-time request in three ways: packetType 7, the req=conskey query,
        /// and the current token passed unchanged in the Authorization header.
        /// </summary>
        public async Task<AagAuthTokenResponse> DoGetRefreshedToken(string currentToken, string id1, string id2, string id3, string id4)
        {

            AagAuthTokenRequest requestPayloadJson = new AagAuthTokenRequest()
            {
                packetType = 7,
                tertiaryData = id1 + "," + id2 + "," + id3 + "," + id4
            };

            string requestPayload = JsonConvert.SerializeObject(requestPayloadJson).Replace("\r\n", "");
            var request = new HttpRequestMessage(HttpMethod.Post, RequestUri + UriSuffixAuth + "?req=conskey");
            request.Headers.Add("Authorization", currentToken);
            request.Content = new StringContent(requestPayload, Encoding.UTF8, "application/json");

            var response = await client.SendAsync(request);         
            response.EnsureSuccessStatusCode();
            var responseContent = await response.Content.ReadAsStringAsync();
            AagAuthTokenResponse aagAuthResponse = JsonConvert.DeserializeObject<AagAuthTokenResponse>(responseContent);
            return aagAuthResponse;
        }
    }
}
