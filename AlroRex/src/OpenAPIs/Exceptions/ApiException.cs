using System;

namespace AlroRex.OpenAPIs.Exceptions
{
    /// <summary>
    /// An error answer from one of the vendor's cloud APIs: the HTTP status and the unparsed body.
    /// </summary>
    public class ApiException : Exception
    {
        /// <summary>
        /// Gets the HTTP status code.
        /// </summary>
        public int StatusCode { get; private set; }

        /// <summary>
        /// Gets the unparsed response body.
        /// </summary>
        public string Response { get; private set; }

        public ApiException(string message, int statusCode, string response, Exception innerException = null)
            : base(message, innerException)
        {
            this.StatusCode = statusCode;
            this.Response = response;
        }
    }
}
