namespace CalteVan.Services
{
    /// <summary>
    /// Event published when the UseGridView preference changes.
    /// </summary>
    public class UseGridViewChangedEvent
    {
        /// <summary>Gets a value indicating whether the grid view is used.</summary>
        public bool UseGridView { get; }

        /// <summary>
        /// Immutable so a published value cannot be changed by one subscriber before another reads
        /// it.
        /// </summary>
        public UseGridViewChangedEvent(bool useGridView)
        {
            UseGridView = useGridView;
        }
    }
}
