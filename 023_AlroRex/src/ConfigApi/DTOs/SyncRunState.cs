namespace AlroRex.ConfigApi.DTOs
{
    public enum NetworkReachabilityDebugScenario
    {
        Success,
        Warning,
        Failure
    }

    /// <summary>
    /// Only the queued and active states are shown; a finished run has no member here.
    /// </summary>
    public enum SyncRunState
    {
        Queued,
        Active,
    }
}
