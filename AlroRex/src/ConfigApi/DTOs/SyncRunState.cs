namespace AlroRex.ConfigApi.DTOs
{
    public enum NetworkReachabilityDebugScenario
    {
        Success,
        Warning,
        Failure
    }

    /// <summary>
    /// Queued and active runs, and failed runs kept for display; a run that succeeded has no member here.
    /// </summary>
    public enum SyncRunState
    {
        Queued,
        Active,
        Failed,
    }
}
