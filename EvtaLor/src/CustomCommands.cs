namespace EvtaLor
{
    /// <summary>
    /// Service control codes 128 to 255 are reserved for custom commands, so values stay in that
    /// range.
    /// </summary>
    public enum CustomCommands
    {
        //List with custom commands inside the service
        RunNow = 128,
        ReloadSettings = 129,
        TestSqlConnectionAsSystem = 130,
        TestSccmConnectionAsSystem = 131,
        TriggerSupSyncDelta = 132,
        TriggerSupSynFull = 133,
        PublishCvePatches = 134,
        SelectiveSync = 135
    }
}
