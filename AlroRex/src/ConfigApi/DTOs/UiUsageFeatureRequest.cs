namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>
    /// Wire body for reporting the use of a UI feature, identified by
    /// its feature key.
    /// </summary>
    public class UiUsageFeatureRequest
    {
        /// <summary>
        /// Key naming the UI feature that was used.
        /// </summary>
        public string FeatureKey { get; set; }

        public string CorrelationId { get; set; }
    }
}
