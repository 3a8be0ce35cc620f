namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>The state of the publisher's cloud connection as api/cloudconnection/status reports it.</summary>
    public class CloudConnectionStatusDto
    {
        public bool Connected { get; set; }

        public bool IsConfigured { get; set; }

        /// <summary>"Connected", "Disconnected" or "Not Configured".</summary>
        public string StatusText { get; set; }
    }
}
