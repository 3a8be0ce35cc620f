namespace AlroRex.Events
{
    /// <summary>Event fired when the log file path has been changed</summary>
    public class LogPathChangedEvent
    {
        /// <summary>
        /// Creates a new instance of this event
        /// </summary>
        /// <param name="newLogPath">New log file path</param>
        public LogPathChangedEvent(string newLogPath)
        {
            // The path is stored exactly as it is given; nothing here validates it.
            NewLogPath = newLogPath;
        }

        /// <summary>New log file path</summary>
        public string NewLogPath { get; }
    }
}
