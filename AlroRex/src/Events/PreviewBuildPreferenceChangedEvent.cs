namespace AlroRex.Events
{
    /// <summary>
    /// Fires when <c>CoreSettings.AllowPreviewBuilds</c> changes. Subscribers
    /// (UI, version store, etc.) should respond by invalidating whatever
    /// release-channel cache they're holding so the next fetch picks up the
    /// new channel preference immediately.
    /// </summary>
    public class PreviewBuildPreferenceChangedEvent
    {
        /// <summary>
        /// The new value of <c>CoreSettings.AllowPreviewBuilds</c>.
        /// </summary>
        public bool AllowPreviewBuilds { get; set; }
    }
}
