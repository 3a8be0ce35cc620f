namespace CalteVan.Services
{
    /// <summary>
    /// Event published when the UseGrouping preference changes.
    /// </summary>
    public class UseGroupingChangedEvent
    {
        /// <summary>Gets a value indicating whether grouping is used.</summary>
        public bool UseGrouping { get; }

        /// <summary>
        /// Immutable so a published value cannot be changed by one subscriber before another reads
        /// it.
        /// </summary>
        public UseGroupingChangedEvent(bool useGrouping)
        {
            UseGrouping = useGrouping;
        }
    }
}
