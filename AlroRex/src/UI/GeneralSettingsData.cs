/*
 * Holds license, timestamp server and certificate status values; the license flags are plain
 * booleans set from outside.
 */
namespace AlroRex.UI
{
    public class GeneralSettingsData
    {
        public string LicenseKey { get; set; }
        public bool UseTrialCatalog { get; set; }
        public bool IsLicenseValid { get; set; }
        public bool IsLicenseKeyWellformed { get; set; }
        public string TimestampServerUrl { get; set; }
        public bool UseDefaultTimestampServer { get; set; }
        public string CertificateStatus { get; set; }
    }

}
