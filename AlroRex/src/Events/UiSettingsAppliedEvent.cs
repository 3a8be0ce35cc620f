using AlroRex.ConfigApi.DTOs;

namespace AlroRex.Events
{
    /// <summary>
    /// Raised when the service has successfully applied a settings change.
    /// Subscribers can use this to refresh local state or notify the user.
    /// </summary>
    public class UiSettingsAppliedEvent
    {
        /// <summary>
        /// Details of the settings change that the service applied.
        /// </summary>
        public SettingsAppliedInfo Settings { get; set; }
    }

}
