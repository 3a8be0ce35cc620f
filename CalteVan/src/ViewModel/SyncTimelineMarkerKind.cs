namespace CalteVan.ViewModel
{
    /// <summary>Visual/interaction kind of a marker on the sync timeline.</summary>
    public enum SyncTimelineMarkerKind
    {
        /// <summary>
        /// Cluster stands for several markers drawn as one. The other members describe a single
        /// sync's state.
        /// </summary>
        Planned,
        Cluster,
        Waiting,
        Skipped,
        Past,
        Running,
        Queued
    }
}
