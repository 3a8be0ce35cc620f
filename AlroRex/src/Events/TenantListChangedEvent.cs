namespace AlroRex.Events
{
    /// <summary>
    /// Broadcast when the multitenant profile list is fetched and cached.
    /// Subscribers (e.g. the CloudSettingsTab tenant table) need this to rebind any tenant rows
    /// that could not be resolved when a UI's own fetch ran before this cache was warmed.
    /// </summary>
    public class TenantListChangedEvent
    {
    }
}
