/*
 * Holds a message, an HTTP status and an error-type label for a failed usage send. The client
 * below builds one for each failed local check and copies it into a result instead of throwing it.
 */
using System;
using System.Net;

namespace VELVEREN.Usage.Common.Exceptions
{
    /// <summary>
    /// Deprecated compatibility exception.
    /// </summary>
    [Obsolete("Use the velveren.usage.common.UsageException hierarchy. Retained for backward compatibility.")]
    public class UsageServiceException : Exception
    {
        public HttpStatusCode StatusCode { get; }
        public string ErrorType { get; }
        /// <summary>
        /// Status 500 and above, or 408, counts as retryable: a local-check 400 gives false, while
        /// 503 gives true.
        /// </summary>
        public bool IsRetryable => (int)StatusCode >= 500 || StatusCode == HttpStatusCode.RequestTimeout;

        public UsageServiceException(string message, HttpStatusCode statusCode, string errorType) : base(message)
        {
            StatusCode = statusCode;
            ErrorType = errorType;
        }

        public UsageServiceException(string message, HttpStatusCode statusCode, string errorType, Exception innerException) : base(message, innerException)
        {
            StatusCode = statusCode;
            ErrorType = errorType;
        }
    }
}
