namespace AlroRex.Events
{
    /// <summary>
    /// Fired when the total app count for discovery changes.
    /// </summary>
    public class DiscoveryTotalChanged
    {
        /// <summary>
        /// The new total count of apps.
        /// </summary>
        public DiscoveryTotalChanged(int discoveryTotal)
        {
            DiscoveryTotal = discoveryTotal;
        }

        public int DiscoveryTotal { get; set; }
    }

    /// <summary>
    /// Fired when the discovery interval changes.
    /// </summary>
    public class DiscoveryIntervalChanged
    {
        /// <summary>
        /// No unit or range is enforced here; the value is passed through unchanged.
        /// </summary>
        public DiscoveryIntervalChanged(int discoveryInterval)
        {
            DiscoveryInterval = discoveryInterval;
        }

        public int DiscoveryInterval { get; set; }
    }

    /// <summary>
    /// Fired during discovery progress to indicate the current state.
    /// </summary>
    public class DiscoveryProgressChanged
    {
        /// <summary>
        /// A progress text, passed through as it is given.
        /// </summary>
        public DiscoveryProgressChanged(string progress)
        {
            DiscoveryProgress = progress;
        }

        public string DiscoveryProgress { get; set; }
    }
}
