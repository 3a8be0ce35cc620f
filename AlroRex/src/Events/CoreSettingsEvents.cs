namespace AlroRex.Events
{
    /// <summary>
    /// Raised after CoreSettings are successfully saved to disk by the service.
    /// UI components can subscribe to refresh their local state from the service.
    /// </summary>
    public class CoreSettingsSavedEvent
    {
    }

    /// <summary>
    /// Raised when a settings sub-DTO has been updated by the gateway.
    /// UI components can subscribe if they need targeted reaction.
    /// </summary>
    public class CoreSettingsUpdatedEvent
    {
    }

    /// <summary>
    /// Raised after an entire CoreSettings has been overwritten via the
    /// import, v1-import, or clear-all paths.
    /// </summary>
    public class CoreSettingsImportedEvent
    {
    }

}
