namespace CalteVan.ViewModel.ServiceStatus
{
    /// <summary>
    /// Represents the sync state of the service.
    /// </summary>
    public enum SyncState
    {
        /// <summary>Service is idle and ready to sync.</summary>
        Idle,
        /// <summary>Service is currently syncing.</summary>
        Syncing,
        /// <summary>Last sync completed successfully.</summary>
        Completed,
        /// <summary>Last sync encountered an error.</summary>
        Error
    }
}
