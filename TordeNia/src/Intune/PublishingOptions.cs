using evlaDex.Shared.Models;

namespace TordeNia.Intune
{
    /// <summary>
    /// A tenant's Intune publishing settings, or a product's override of them. The combined values
    /// (CopyAssignments, CopyRequirements, DeleteAssignments, UpdateAppDependencies) are what older
    /// settings files hold; each also stands split into an application and an update profile.
    /// </summary>
    public class PublishingOptions : Model<PublishingOptions>
    {
        public bool AllowAvailableUninstall { get; set; }
        public bool UpdateEspAssociation { get; set; }

        public bool CopyAssignments { get; set; }
        public bool CopyRequirements { get; set; }
        public bool DeleteAssignments { get; set; }
        public bool UpdateAppDependencies { get; set; }

        public bool CopyAssignmentsApplications { get; set; }
        public bool CopyAssignmentsUpdates { get; set; }
        public bool CopyRequirementsApplications { get; set; }
        public bool CopyRequirementsUpdates { get; set; }
        public bool DeleteAssignmentsApplications { get; set; }
        public bool DeleteAssignmentsUpdates { get; set; }
        public bool CopyDependenciesApplications { get; set; }
        public bool CopyDependenciesUpdates { get; set; }

        public bool DeleteApplications { get; set; }
        public int ApplicationRetentionRange { get; set; }
        public bool DeleteUpdates { get; set; }
        public int UpdateRetentionRange { get; set; }
        public bool DelayApplications { get; set; }
        public int ApplicationDelayRange { get; set; }
        public bool DelayUpdates { get; set; }
        public int UpdateDelayRange { get; set; }

        /// <summary>
        /// Win32 app maximum run time in minutes; 120 is the default that settings files leave out.
        /// </summary>
        public int? MaxRunTime { get; set; } = 120;

        public bool SignDetectionScripts { get; set; }
        public string CodeSigningCertificateThumbprint { get; set; }
        public string CodeSigningCertificateStoreName { get; set; }

        /// <summary>
        /// Signing detection scripts needs a code-signing certificate.
        /// </summary>
        public bool IsProperlyConfigured() => !SignDetectionScripts || !string.IsNullOrEmpty(CodeSigningCertificateThumbprint);

        /// <summary>
        /// True when other has the same application-profile values; null never matches.
        /// </summary>
        public bool AppSettingsEqual(PublishingOptions other)
        {
            return other != null
                && AllowAvailableUninstall == other.AllowAvailableUninstall
                && UpdateEspAssociation == other.UpdateEspAssociation
                && CopyAssignmentsApplications == other.CopyAssignmentsApplications
                && CopyRequirementsApplications == other.CopyRequirementsApplications
                && DeleteAssignmentsApplications == other.DeleteAssignmentsApplications
                && CopyDependenciesApplications == other.CopyDependenciesApplications
                && DeleteApplications == other.DeleteApplications
                && ApplicationRetentionRange == other.ApplicationRetentionRange
                && DelayApplications == other.DelayApplications
                && ApplicationDelayRange == other.ApplicationDelayRange
                && MaxRunTime == other.MaxRunTime;
        }

        /// <summary>
        /// True when other has the same update-profile values; null never matches.
        /// </summary>
        public bool UpdateSettingsEqual(PublishingOptions other)
        {
            return other != null
                && CopyAssignmentsUpdates == other.CopyAssignmentsUpdates
                && CopyRequirementsUpdates == other.CopyRequirementsUpdates
                && DeleteAssignmentsUpdates == other.DeleteAssignmentsUpdates
                && CopyDependenciesUpdates == other.CopyDependenciesUpdates
                && DeleteUpdates == other.DeleteUpdates
                && UpdateRetentionRange == other.UpdateRetentionRange
                && DelayUpdates == other.DelayUpdates
                && UpdateDelayRange == other.UpdateDelayRange
                && MaxRunTime == other.MaxRunTime;
        }
    }
}
