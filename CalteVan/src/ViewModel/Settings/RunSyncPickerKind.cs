namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// Identifies which sub-view the Run Sync Now picker should open directly onto,
    /// matching each of the three cards on the Synchronization landing view.
    /// </summary>
    public enum RunSyncPickerKind
    {
        /// <summary>
        /// The order matches the three cards on the Synchronization landing view.
        /// </summary>
        Selective,
        Full,
        Schedule
    }
}
