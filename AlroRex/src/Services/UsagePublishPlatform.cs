namespace AlroRex.Services
{
    /// <summary>
    /// The platform an enabled product publishes to, as reported in the usage configuration
    /// payload. It is sent as its integer value, so the order of the members is fixed.
    /// </summary>
    public enum UsagePublishPlatform
    {
        WsusUpdate,
        ConfigMgrApp,
        IntuneApp,
        IntuneUpdate
    }
}
