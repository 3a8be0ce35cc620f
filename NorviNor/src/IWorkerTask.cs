namespace NorviNor
{
    /// <summary>
    /// The worker's switches that are read from the registry; the member names are the registry value names
    /// (SynchronizationHelper reads them through nameof).
    /// </summary>
    public interface IWorkerTask
    {
        bool DisableTimestamping { get; }
        string DetectionMethodScriptsAddtionalSavePath { get; }
    }
}
