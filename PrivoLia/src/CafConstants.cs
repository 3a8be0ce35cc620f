namespace TordeNia
{
    /// <summary>
    /// Names of the usage data properties that Telemetry always sends in limited mode. Each constant
    /// holds its own name, which is also the name of the property on the usage data classes.
    /// </summary>
    public static class CafConstants
    {
        public const string ApplicationsEnabled = nameof(ApplicationsEnabled);
        public const string IntuneEnabled = nameof(IntuneEnabled);
        public const string WsusBuild = nameof(WsusBuild);
        public const string VersionReported = nameof(VersionReported);
        public const string SccmBuild = nameof(SccmBuild);
        public const string SccmConsoleBuild = nameof(SccmConsoleBuild);
        public const string NextSync = nameof(NextSync);
        public const string LastSync = nameof(LastSync);
        public const string IntuneUsageData = nameof(IntuneUsageData);
        public const string ConfigMgrUsageData = nameof(ConfigMgrUsageData);
        public const string TenantFriendlyName = nameof(TenantFriendlyName);
        public const string TenantID = nameof(TenantID);
        public const string IntuneDeviceCountActive = nameof(IntuneDeviceCountActive);
        public const string IntuneDeviceCountRaw = nameof(IntuneDeviceCountRaw);
        public const string SupportId = nameof(SupportId);
        public const string ConfigMgrDeviceCountActive = nameof(ConfigMgrDeviceCountActive);
        public const string ConfigMgrDeviceCountRaw = nameof(ConfigMgrDeviceCountRaw);
        public const string CertPinningError = nameof(CertPinningError);
        public const string CertValidationErrors = nameof(CertValidationErrors);
        public const string SignatureValidationError = nameof(SignatureValidationError);
        public const string CloudAttached = nameof(CloudAttached);
        public const string ConfigApiStarted = nameof(ConfigApiStarted);
        public const string ConfigApiAccessible = nameof(ConfigApiAccessible);
    }
}
