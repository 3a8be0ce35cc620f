using System;
using System.Threading.Tasks;

namespace AlroRex.Events
{
    /// <summary>
    /// Event to request saving settings from the active tab.
    /// Used by the GlobalSaveBar morph to trigger save across all tabs.
    /// </summary>
    public class RequestSettingsSaveEvent
    {
        /// <summary>
        /// Subscribers may replace SaveTask; a caller that awaits it without any replacement still
        /// gets true at once.
        /// </summary>
        public RequestSettingsSaveEvent(string source)
        {
            Source = source;
            // Default save task - will be replaced by subscribers
            SaveTask = Task.FromResult(true);
        }

        /// <summary>
        /// The source that requested the save.
        /// </summary>
        public string Source { get; }

        /// <summary>
        /// A task that will complete once the save operation is finished.
        /// Subscribers should set this to their save task.
        /// </summary>
        public Task<bool> SaveTask { get; private set; }

        /// <summary>
        /// Sets the save task that will complete when the save operation is done.
        /// </summary>
        public void SetSaveTask(Task<bool> saveTask)
        {
            // A null task is rejected, so SaveTask always holds something that can be awaited.
            SaveTask = saveTask ?? throw new ArgumentNullException(nameof(saveTask));
        }
    }
}
