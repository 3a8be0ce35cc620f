namespace AlroRex.Events
{
    public class SettingsChangedEvent
    {
        /// <summary>
        /// hasChanges defaults to true, so callers that pass only a source still count as dirty.
        /// </summary>
        public SettingsChangedEvent(string source, bool hasChanges = true)
        {
            Source = source;
            HasChanges = hasChanges;
        }
        /// <summary>
        /// The source that triggered the settings change (e.g., "CloudSettingsTab", "ConfigMgrSettingsTab", etc.)
        /// </summary>
        public string Source { get; }

        /// <summary>
        /// Whether there are actually changes to save. Default is true for backwards compatibility.
        /// </summary>
        public bool HasChanges { get; }
    }
}
