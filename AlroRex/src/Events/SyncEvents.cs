using static PelbeFen.Enums;

namespace AlroRex.Events
{
    /// <summary>Event to signify a textual aside</summary>
    public class SyncEvent
    {
        /// <summary>
        /// Creates a new instance of this class to signify a textual aside
        /// </summary>
        /// <param name="eventInfo">Textual info to show</param>
        public SyncEvent(string eventInfo)
        {
            // Free text that is shown as it is given.
            EventInfo = eventInfo;
        }

        /// <summary>Textual aside</summary>
        public string EventInfo { get; }
    }

    /// <summary>Event to signal sync progress</summary>
    public class SyncProgressChanged
    {
        /// <summary>
        /// Creates a new instance of this class to represent the state of progress of the scan
        /// </summary>
        /// <param name="productType">The product type associated with the scan</param>
        /// <param name="currentApp">The application currently being scanned</param>
        /// <param name="progress">How far along the the scan is</param>
        /// <param name="total">The total number of applications that can be scanned</param>
        public SyncProgressChanged(ProductType productType, string currentApp, int progress, int total)
        {
            // Progress and Total are raw counts, not a percentage. For example, progress 3 of
            // total 12 shows 25%. A Total of 0 must be checked before dividing.
            ProductType = productType;
            CurrentApp = currentApp;
            Progress = progress;
            Total = total;
        }

        /// <summary>The product type associated with this sync</summary>
        public ProductType ProductType { get; }

        /// <summary>The application currently being synced</summary>
        public string CurrentApp { get; }

        /// <summary>How far along the the sync is</summary>
        public int Progress { get; }

        /// <summary>The total number of applications that can be synced</summary>
        public int Total { get; }
    }

    /// <summary>
    /// Fired when a sync (device targeting) completes successfully.
    /// </summary>
    public class SyncCompleted
    {
        /// <summary>
        /// The last sync date, carried as an ISO date string rather than a DateTime.
        /// </summary>
        public string LastSyncDateIso { get; set; }
    }

    /// <summary>
    /// Fired when the sync schedule is recalculated.
    /// </summary>
    public class SyncScheduleRecalculated
    {
        /// <summary>
        /// The next sync date, as an ISO date string.
        /// </summary>
        public string NextSyncDateIso { get; set; }
    }

    /// <summary>
    /// Fired when publisher statistics have been refreshed and are ready for display.
    /// </summary>
    public class PublisherStatisticsRefreshed
    {
        /// <summary>
        /// Only tells subscribers that fresh statistics are ready to be read; it carries no data.
        /// </summary>
        public PublisherStatisticsRefreshed() { }
    }

    /// <summary>
    /// Fired when an error occurs during sync that should be shown on the main status panel.
    /// </summary>
    public class SyncErrored
    {
        /// <summary>
        /// The message that is shown on the main status panel.
        /// </summary>
        public SyncErrored(string errorMessage)
        {
            ErrorMessage = errorMessage;
        }

        public string ErrorMessage { get; }
    }

    /// <summary>
    /// Fired when the sync displays are reset (e.g., on startup before workers have run).
    /// </summary>
    public class SyncReset
    {
    }
}
