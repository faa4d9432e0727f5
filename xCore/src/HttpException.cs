using System;
using System.Net;

namespace xCore
{
    /// <summary>An HTTP answer that was not a success, with its status code.</summary>
    public class HttpException : Exception
    {
        public HttpStatusCode StatusCode { get; }

        public HttpException(HttpStatusCode statusCode, string message) : base(message)
        {
            StatusCode = statusCode;
        }
    }
}
