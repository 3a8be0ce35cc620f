/*
 * Exception carrying an HTTP failure (status code, raw response body and response headers), whose
 * ToString puts status and body ahead of the standard exception text.
 */
using System;
using System.Collections.Generic;

namespace AlroRex.Exceptions
{
    public class ConfigApiException : Exception
    {
         /// <summary>
        /// Gets the HTTP status code.
        /// </summary>
        public int StatusCode { get; private set; }

        /// <summary>
        /// Gets the unparsed response body.
        /// </summary>
        public string Response { get; private set; }

        /// <summary>
        /// Gets the response headers.
        /// </summary>
        public IReadOnlyDictionary<string, IEnumerable<string>> Headers { get; private set; }

        /// <summary>
        /// Constructors without a status code leave StatusCode at 0, and Response and Headers at
        /// null.
        /// </summary>
        public ConfigApiException() : base() { }

        public ConfigApiException(string message) : base(message) { }
        
        public ConfigApiException(string message, int statusCode) : base(message) { this.StatusCode = statusCode; }

        public ConfigApiException(string message, Exception innerException) : base(message, innerException) { }

        public ConfigApiException(string message, int statusCode, string response, IReadOnlyDictionary<string, IEnumerable<string>> headers = null, Exception innerException = null)
            : base(message, innerException)
        {
            this.StatusCode = statusCode;
            this.Response = response;
            this.Headers = headers;
        }

        public override string ToString()
        {
            // Example: status 404 with no body gives "HTTP Response:\n\nStatus Code:
            // 404\nResponse: (null)", followed by the base text with the message and stack trace.
            var message = $"HTTP Response:\n\nStatus Code: {StatusCode}\nResponse: {Response ?? "(null)"}\n\n{base.ToString()}";
            
            return message;
        }
    }
}
