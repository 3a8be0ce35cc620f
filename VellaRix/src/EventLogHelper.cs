using System;
using System.Diagnostics;

namespace VellaRix
{
    /// <summary>
    /// Provides helper methods for managing Windows Event Logs.
    /// </summary>
    public class EventLogHelper
    {
        /// <summary>
        /// Defines event IDs used for different log entries.
        /// </summary>
        public enum EventID : int
        {
            /// <summary>
            /// The IDs fall into ranges: 1000s for sync and lock events, 2000 to 6000 for outcomes
            /// of individual changes, 3000s for failures and settings results, and 9000s for the
            /// end of a sync and fatal errors.
            /// </summary>
            StartOfSync = 1000,
            EnterSlimReadLock = 1001,
            EnterSlimWriteLock = 1002,
            ExitSlimReadLock = 1003,
            ExitSlimWriteLock = 1004,
            SlimReadLockTimeout = 1005,
            SettingsWriteLockTimeout = 1006,
            SuccessfullyChangedUpdate = 2000,
            UnsuccessfullyChangedUpdate = 3000,
            SyncFailed = 3001,
            LicenseProblem = 3002,
            CatalogNotTrusted = 3003,
            UnsuccessfullyChangedApplication = 3004,
            SccmConsoleMissing = 3005,
            UnsuccessfullyChangedIntuneApp = 3006,
            UnsuccessfullyChangedIntuneUpdate = 3007,
            CatalogSignDateInvalid = 3008,
            SettingsSuccessfullySaved = 3009,
            SettingsFailedToSave = 3010,
            SuccessfullyChangedApplication = 4000,
            SuccessfullyChangedIntuneApp = 5000,
            SuccessfullyChangedIntuneUpdate = 6000,
            EndOfSync = 9000,
            SyncLoopError = 9001,
            WorkerFatalError = 9002,
        }

        /// <summary>
        /// Gets the name of the event log.
        /// </summary>
        public string LogName { get; } = string.Empty;

        /// <summary>
        /// Gets the source name for the event log.
        /// </summary>
        public string SourceName { get; } = string.Empty;

        /// <summary>
        /// Initializes a new instance of the <see cref="EventLogHelper"/> class.
        /// </summary>
        /// <param name="logName">The name of the log file.</param>
        /// <param name="sourceName">The source name for the log.</param>
        public EventLogHelper(string logName = "RallaTix Publishing Service", string sourceName = "MELBEREN Worker")
        {
            LogName = logName;
            SourceName = sourceName;
        }

        /// <summary>
        /// Writes an entry to the event log.
        /// </summary>
        /// <param name="text">The text to log.</param>
        /// <param name="level">The level of the log entry.</param>
        /// <param name="eventId">The event ID.</param>
        public void WriteEntry(string text, EventLogEntryType level, EventID eventId)
        {
            // Every failure in this method is swallowed, so an entry can be lost without any sign
            // to the caller.
            try
            {
                // Check to see if the Event Log already exists. If it does not, create it.
                if (!EventLog.SourceExists(SourceName))
                {
                    // Creating a source needs administrative rights; any failure here or in the
                    // write below is caught and dropped, so a missing source never reaches the
                    // caller as an exception.
                    EventLog.CreateEventSource(SourceName, LogName);

                    // Set buffer to 30 MB
                    using (EventLog myLog = new EventLog(LogName))
                    {
                        // 30720 KB is 30 MB. The size is set only when the source is first created, so
                        // an existing log keeps whatever limit it already has.
                        myLog.MaximumKilobytes = 30720;
                    }
                }

                // Write event log entry
                EventLog.WriteEntry(SourceName, text, level, Convert.ToInt32(eventId));
            }
            catch (Exception ex)
            {
                ex.GetType();
            }
        }

        /// <summary>
        /// Clears the event log.
        /// </summary>
        public void ClearEventLog()
        {
            // Unlike WriteEntry, this method and the two below do not catch exceptions, so a
            // missing log or source throws to the caller.
            using (EventLog myLog = new EventLog(LogName))
            {
                myLog.Clear();
            }
        }

        /// <summary>
        /// Deletes the event log.
        /// </summary>
        public void DeleteEventLog()
        {
            EventLog.Delete(LogName);
        }

        /// <summary>
        /// Deletes the event source.
        /// </summary>
        public void DeleteEventSource()
        {
            EventLog.DeleteEventSource(SourceName);
        }
    }
}
