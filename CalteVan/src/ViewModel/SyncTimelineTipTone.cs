namespace CalteVan.ViewModel
{
    /// <summary>Semantic tone of the tip-panel header (driven by marker kind / missed state).</summary>
    public enum SyncTimelineTipTone
    {
        /// <summary>
        /// Each tone colours the tip-panel header. Normal is the neutral default.
        /// </summary>
        Normal,
        Accent,
        Success,
        Error
    }
}
