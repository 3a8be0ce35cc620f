using AlroRex.ConfigApi.DTOs;

namespace AlroRex.Events
{
    /// <summary>
    /// Published when the Administrator
    /// Service reports an update for the locally-installed editions. Carries
    /// the full status response so the UI can show details.
    /// </summary>
    public class NewVersionAvailableEvent
    {
        /// <summary>
        /// The full status response, as the service reported it.
        /// </summary>
        public SelfUpdateStatusResponse Status { get; set; }
    }
}
