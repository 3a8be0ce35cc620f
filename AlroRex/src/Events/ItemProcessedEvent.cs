namespace AlroRex.Events
{
    /// <summary>
    /// Class to represent the information about an item being published (useful for updating UI)
    /// </summary>
    public class ItemProcessedEvent
    {
        /// <summary>
        /// Creates a new instance of this class to represent the data being published while an item is being synced
        /// </summary>
        /// <param name="title">Title of the app</param>
        /// <param name="percentDone">How complete the sync of the app is</param>
        /// <param name="errorMessage">Any error messages associated with the app's sync</param>
        public ItemProcessedEvent(string title, int percentDone, string errorMessage)
        {
            // Holds one item's progress report for the UI.
            Title = title;
            // The shown code does not enforce any range on percentDone.
            PercentDone = percentDone;
            // The error message may be null. When it is set, it means the license restriction
            // stopped the whole sync.
            ErrorMessage = errorMessage;
        }

        /// <summary>Title of the app that is being processed</summary>
        public string Title { get; }

        /// <summary>How complete the sync of the app is</summary>
        public int PercentDone { get; }

        /// <summary>
        /// Currently only used for license restriction. If provided, then none of the apps were synced because the license doesn't allow for it <br />
        /// </summary>
        public string ErrorMessage { get; }
    }
}
