namespace CalteVan.ViewModel
{
    /// <summary>
    /// Timeline state carried on the right-hand tip list: the item's own colour/glow when
    /// <see cref="Planned"/>, otherwise the neutral state colour.
    /// </summary>
    public enum SyncTimelineListState
    {
        /// <summary>
        /// Only Planned uses the item's own colour and glow. Every other state uses its neutral
        /// state colour.
        /// </summary>
        Planned,
        Waiting,
        Skipped,
        Running,
        Queued,
        Failed
    }
}
