namespace velveren.usage.common
{
    /// <summary>
    /// Short, stable error type names.
    /// </summary>
    public static class UsageErrorTypes
    {
        /// <summary>The service rejected the report body itself.</summary>
        public const string InvalidRequest = "Invalid request";

        /// <summary>
        /// These values are human-readable text; a caller that branches on the outcome should use
        /// UsageFailureReason rather than compare these strings.
        /// </summary>
        public const string PayloadTooLarge = "Payload too large";

        public const string PayloadTooDeep = "Payload too deep";

        public const string NotSerializable = "Data not serializable";

        /// <summary>The pid is unknown or its telemetry key is missing or wrong.</summary>
        public const string ProductNotConfigured = "Product not configured";

        /// <summary>The service did not admit the report for storage.</summary>
        public const string InvalidRequestFormat = "Invalid request format";

        public const string InvalidData = "Invalid data";

        public const string MethodNotAllowed = "Method not allowed";

        public const string UnsupportedMediaType = "Content-Type must be application/json";

        public const string RateLimited = "Rate limited";

        public const string RequestTimeout = "Request timeout";

        public const string ServiceUnavailable = "Service unavailable";

        public const string ServerError = "Server error";

        public const string UnknownError = "Unknown error";

        public const string TransportError = "Transport error";

        public const string Timeout = "Timeout";

        public const string Canceled = "Canceled";

        public const string Offline = "Offline";
    }
}
