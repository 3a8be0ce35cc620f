namespace AlroRex.Services.Interfaces
{
    /// <summary>Provides service-side diagnostic artifacts requested by connected endpoints.</summary>
    public interface IDiagnosticsService
    {
        /// <summary>Packages the core-service log directory definitively read from registry.</summary>
        byte[] CollectServiceLogsZip();

        /// <summary>Returns the core-service log directory definitively read from registry.</summary>
        string GetLogDirectory();

        /// <summary>Returns the path of ConfigMgr's wsyncmgr.log on this machine; empty when ConfigMgr is not installed.</summary>
        string GetWsyncmgrLogPath();
    }
}
