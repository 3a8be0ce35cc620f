namespace velveren.usage.common
{
    /// <summary>
    /// Groups every possible <see cref="UsageResult"/> outcome into a small, stable set a caller
    /// can branch on instead of parsing the human-readable <see cref="UsageResult.Error"/> text.
    /// </summary>
    public enum UsageFailureReason
    {
        /// <summary>No failure occurred.</summary>
        None,

        /// <summary>The report was not accepted as a valid request.</summary>
        InvalidReport,

        /// <summary>Encoded payload exceeds the stream's configured maximum size.</summary>
        PayloadTooLarge,

        /// <summary>Payload nesting exceeds the stream's configured maximum depth.</summary>
        PayloadTooDeep,

        /// <summary>The report could not be serialized for transmission.</summary>
        SerializationFailed,

        /// <summary>
        /// The <c>pid</c> is unknown or its <c>X-VELVEREN-Telemetry-Key</c> is missing or wrong.
        /// </summary>
        ProductNotConfiguredOrInvalidKey,

        /// <summary>The report is not admitted for storage.</summary>
        InvalidRequestFormat,

        /// <summary>Inbound body is not valid data.</summary>
        InvalidData,

        /// <summary>Endpoint only accepts POST.</summary>
        MethodNotAllowed,

        /// <summary>Request Content-Type is missing or not application/json.</summary>
        UnsupportedMediaType,

        /// <summary>Request body was rejected outright as too large.</summary>
        PayloadRejectedTooLarge,

        /// <summary>Service is throttling inbound usage telemetry.</summary>
        RateLimited,

        /// <summary>The service timed out reading the request.</summary>
        ServiceRequestTimeout,

        /// <summary>Service is unavailable.</summary>
        ServiceUnavailable,

        /// <summary>A server error not covered by <see cref="ServiceUnavailable"/> or <see cref="ServiceRequestTimeout"/>.</summary>
        ServerError,

        /// <summary>A response status this SDK does not map to a more specific reason.</summary>
        UnexpectedStatusCode,

        /// <summary>A success status whose JSON body lacks the expected record id.</summary>
        UnexpectedResponse,

        /// <summary>A success status whose body is not JSON, so the endpoint is not the usage service.</summary>
        MisconfiguredServer,

        /// <summary>The request could not reach the service at all.</summary>
        NetworkUnreachable,

        /// <summary>The request did not complete within the configured Timeout.</summary>
        Timeout,

        /// <summary>The caller cancelled the request.</summary>
        Canceled,

        /// <summary>The client is offline and sent nothing.</summary>
        Offline,

        /// <summary>An unexpected failure not otherwise classified.</summary>
        UnexpectedError,
    }
}
