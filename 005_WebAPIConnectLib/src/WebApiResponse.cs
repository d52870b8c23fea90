/*
 * Wraps an HttpResponseMessage, passing through its success flag, content and status code, plus a
 * settable ErrorMessages string.
 */
using System.Net.Http;
using System.Web;

namespace WebAPIConnectLib
{
    public class WebApiResponse
    {
        public HttpResponseMessage Response;
        public string ErrorMessages { get; set; }

        public WebApiResponse(HttpResponseMessage response)
        {
            Response = response;
        }

        /// <summary>
        /// Accessors read Response on each call, so reassigning the public field changes what they
        /// return.
        /// </summary>
        public bool IsSuccessStatusCode()
        {
            return this.Response.IsSuccessStatusCode;
        }
        public HttpContent Content()
        {
            return this.Response.Content;
        }
        public System.Net.HttpStatusCode StatusCode()
        {
            return this.Response.StatusCode;
                
        }
    }
}
