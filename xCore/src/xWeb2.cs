/*
 * Sends HTTP requests through one shared HttpClient whose pipeline runs TimeoutHandler before a
 * decompressing HttpClientHandler, and turns responses into strings. SetTimeout stores a
 * per-request timeout in the request's Properties under a fixed key, and the handler reads it back
 * through GetTimeout. WebConnect either builds a request from a URL, method, optional payload,
 * accept header and extra headers, or sends a ready request; both return the unawaited send task.
 * HandleResponse and HandleResponseAsync read the body and throw HttpException for non-success
 * status codes.
 */
using Microsoft.VisualBasic;
using static xCore.modLogger;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace xCore
{
    public enum EnumHttpMethod
    {
        GET, HEAD, POST, PUT, PATCH, DELETE, OPTIONS, TRACE
    }

    public static class xWeb2
    {
        const string TimeoutPropertyKey = "RequestTimeout";
        /// <summary>
        /// Created once when the class is first used and reused by every call, so all requests
        /// share the same handler chain.
        /// </summary>
        private static HttpClient _httpClient = GetHttpHandler();
        private static HttpClient GetHttpHandler()
        {
            var TimeoutHandler = new TimeoutHandler();
            TimeoutHandler.InnerHandler = 
                new HttpClientHandler()
                {
                    AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate
                };
            
            // The client's own timeout, 100 seconds by default, is disabled so that only
            // TimeoutHandler decides when a request times out and can raise TimeoutException.
            return new HttpClient(TimeoutHandler)
            {
                Timeout = System.Threading.Timeout.InfiniteTimeSpan  // set so that the horrible exception doesn't get thrown on cancellation
            };
        }
        public static void SetTimeout(HttpRequestMessage Request, TimeSpan Timeout)
        {
            if (Request == null)
                throw new ArgumentNullException(nameof(Request));
            Request.Properties[TimeoutPropertyKey] = Timeout;
        }

        public static TimeSpan? GetTimeout(HttpRequestMessage Request)
        {
            if (Request == null)
                throw new ArgumentNullException(nameof(Request));

            // Only a stored TimeSpan counts; a missing key or a value of another type yields null,
            // and the handler then falls back to its default.
            if (Request.Properties.TryGetValue(TimeoutPropertyKey, out object value)
                && value is TimeSpan
                && value != null) // Avoid "-Nullable object must have a value."
                return (TimeSpan)value;
            return (TimeSpan?)null;
        }

        public static Task<HttpResponseMessage> WebConnect(string Url, EnumHttpMethod Method = EnumHttpMethod.POST, string Payload = "", string ContentType = "application/json", string AcceptHeader = "application/json", Dictionary<string, string> Headers = null, TimeSpan? ReqTimeout = null)
        {
            // The enum name becomes the method string, so POST sends "POST".
            var request = new HttpRequestMessage(new HttpMethod(Method.ToString()), Url);

            if (ReqTimeout != null)
                SetTimeout(request, (TimeSpan)ReqTimeout);

            if (!String.IsNullOrWhiteSpace(AcceptHeader))
                request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue(AcceptHeader));

            if (Headers != null)
                foreach(KeyValuePair<string,string> kvp in Headers)
                    request.Headers.Add(kvp.Key, kvp.Value);

            // An empty or whitespace payload sends no body at all, and ContentType is then
            // ignored.
            if (!String.IsNullOrWhiteSpace(Payload))
                request.Content = new StringContent(Payload, Encoding.UTF8, ContentType);

            return _httpClient.SendAsync(request);
        }

        public static Task<HttpResponseMessage> WebConnect(HttpRequestMessage Request, TimeSpan? ReqTimeout = null)
        {
            if (Request == null)
                throw new ArgumentNullException(nameof(Request));

            if (ReqTimeout != null)
                SetTimeout(Request, (TimeSpan)ReqTimeout);

            return _httpClient.SendAsync(Request);
        }
        public static string HandleResponse(HttpResponseMessage Response)
        {
            // Starting from the reason phrase means a non-success response whose body cannot be
            // read still produces an HttpException carrying that phrase; on a success response, a
            // read failure is rethrown instead.
            var ReturnValue = Response.ReasonPhrase;


            try
            {
                ReturnValue = Response.Content.ReadAsStringAsync().Result;
            }
            catch(Exception e)
            {
                Logger.LogException("Error reading content of HttpResponseMessage", e, "xWeb2.HandleResponse");
                if (Response.IsSuccessStatusCode)
                    throw;
            }

            if (!Response.IsSuccessStatusCode)
                throw new HttpException(Response.StatusCode, solvodexCore.Nz(ReturnValue, Response.StatusCode.ToString()));

            return ReturnValue;

        }

        public static async Task<string> HandleResponseAsync(HttpResponseMessage Response)
        {

            var ReturnValue = Response.ReasonPhrase;

            try
            {
                // Awaited without capturing the context, whereas HandleResponse blocks on Result.
                ReturnValue = await Response.Content.ReadAsStringAsync().ConfigureAwait(false);
            } catch (Exception e)
            {
                Logger.LogException("Error reading content of HttpResponseMessage", e, "xWeb2.HandleResponseAsync");
                if (Response.IsSuccessStatusCode)
                    throw;
            }

            if (!Response.IsSuccessStatusCode)
                throw new HttpException(Response.StatusCode, ReturnValue ?? Response.ReasonPhrase);

            return ReturnValue;
        }
    }
}
