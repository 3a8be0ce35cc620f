namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>
    /// Request to test SMS provider connection using provided credentials
    /// </summary>
    public class SmsProviderTestRequestDto
    {
        /// <summary>
        /// The SMS provider display name to test (e.g., "SMS Global")
        /// </summary>
        public string SmsProviderName { get; set; }

        /// <summary>
        /// The login/username for the provider
        /// </summary>
        public string SmsLogin { get; set; }

        /// <summary>
        /// The password for the provider
        /// </summary>
        public string SmsPassword { get; set; }
    }

    /// <summary>
    /// Result of testing SMS provider connection
    /// </summary>
    public class SmsProviderTestResultDto
    {
        /// <summary>
        /// Whether the authentication was successful
        /// </summary>
        public bool Success { get; set; }

        /// <summary>
        /// Client-safe error message if authentication failed
        /// </summary>
        public string ErrorMessage { get; set; }

        /// <summary>
        /// Whether the failure was an authorization/authentication failure
        /// </summary>
        public bool Unauthorized { get; set; }
    }
}
