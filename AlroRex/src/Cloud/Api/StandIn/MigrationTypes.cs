// Plain stand-in for the generated client of the vendor's cloud API (Migration), written for this project: the types its
// generated DTOs and callers name, with only the members they use. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.Migration
{
    public enum BinaryCapability
    {
    }

    public class CMAppObjectId
    {
        public string Name { get; set; }
        public string Scope { get; set; }
        public int? Version { get; set; }
    }

    public class CMDeploymentInfo
    {
        public string ApplicationName { get; set; }
        public bool? ApplyToSubTargets { get; set; }
        public int? AppModelID { get; set; }
        public string AssignedCI_UniqueID { get; set; }
        public CMAssignmentAction? AssignmentAction { get; set; }
        public string AssignmentDescription { get; set; }
        public int? AssignmentID { get; set; }
        public string AssignmentName { get; set; }
        public string AssignmentUniqueID { get; set; }
        public CMAssignmentType? AssignmenType { get; set; }
        public string CollectionName { get; set; }
        public bool? ContainsExpiredUpdates { get; set; }
        public System.DateTime? CreationTime { get; set; }
        public int? DesiredConfigType { get; set; }
        public bool? DisableMomAlerts { get; set; }
        public int? DpLocality { get; set; }
        public bool? Enabled { get; set; }
        public System.DateTime? LastModificationTime { get; set; }
        public string LastModifiedBy { get; set; }
        public int? LocaleID { get; set; }
        public bool? LogComplianceToWinEvent { get; set; }
        public bool? NotifyUser { get; set; }
        public int? OfferFlags { get; set; }
        public int? OfferTypeID { get; set; }
        public bool? OverrideServiceWindows { get; set; }
        public bool? PersistOnWriteFilterDevices { get; set; }
        public int? Priority { get; set; }
        public bool? RaiseMomAlertsOnFailure { get; set; }
        public bool? RebootOutsideOfServiceWindows { get; set; }
        public bool? RequireApproval { get; set; }
        public bool? SendDetailedNonComplianceStatus { get; set; }
        public bool? SoftDeadlineEnabled { get; set; }
        public string SourceSite { get; set; }
        public System.DateTime? StartTime { get; set; }
        public int? StateMessagePriority { get; set; }
        public int? SuppressReboot { get; set; }
        public string TargetCollectionID { get; set; }
        public bool? UpdateSupersedence { get; set; }
        public bool? UseGMTTimes { get; set; }
        public bool? UserUIExperience { get; set; }
        public bool? WoLEnabled { get; set; }
    }

    public class CMDeploymentType
    {
        public int CI_ID { get; set; }
        public System.Collections.Generic.ICollection<CMDependencyGroup> DependencyGroups { get; set; }
        public System.Collections.Generic.ICollection<CMSupersedenceInfo> Supersedes { get; set; }
        public string Description { get; set; }
        public CMAppObjectId Id { get; set; }
        public Installer Installer { get; set; }
        public System.Collections.Generic.ICollection<string> Languages { get; set; }
        public System.Collections.Generic.ICollection<CMRequirement> Requirements { get; set; }
        public string Title { get; set; }
        public bool? IsMigratable { get; set; }
    }

    public enum CMDeploymentTypeDesiredState
    {
    }

    public class CMDisplayInfo
    {
        public string Description { get; set; }
        public string Icon { get; set; }
        public System.Uri InfoUrl { get; set; }
        public string InfoUrlText { get; set; }
        public bool IsChanged { get; set; }
        public bool IsReadOnly { get; set; }
        public string Language { get; set; }
        public System.Uri PrivacyUrl { get; set; }
        public string Publisher { get; set; }
        public System.DateTime? ReleaseDate { get; set; }
        public System.Collections.Generic.ICollection<string> Tags { get; set; }
        public string Title { get; set; }
        public System.Collections.Generic.ICollection<string> UserCategories { get; set; }
        public string Version { get; set; }
    }

    public enum CatalogFeedType
    {
    }

    public class CustomScriptDto
    {
    }

    public class DeferralPolicyDto
    {
    }

    public class DetectionRulesEntity
    {
    }

    public enum FocusAssistPolicy
    {
    }

    public class HashAlgorithms4
    {
    }

    public enum InstallationBehavior
    {
    }

    public enum InstallerType
    {
    }

    public enum NotificationPolicy
    {
    }

    public enum PsadtContentVersion
    {
    }

    public enum PublicationState
    {
    }

    public enum RequirementArchitecture
    {
    }

    public class ReturnCodeEntity
    {
    }

    public class SMS_SDMPackageLocalizedData
    {
        public int LocaleID { get; set; }
        public string LocalizedData { get; set; }
    }

    public enum Severity
    {
    }

    public enum SqlSearchTarget
    {
    }

    public enum UpdateClassification
    {
    }

    public enum UpdateState
    {
    }

    public class ProductMigrationDto
    {
    }

    public class GetApplicationDtoPaginationDto
    {
    }

    public class GetMigrationStatusDto
    {
    }

    public class GetProductInfoDto
    {
    }

    public class GetMigrationsDto
    {
    }

    public class ConfigManagerAssignment
    {
    }

    public class ApplicationMigrationExternalErrorsDto
    {
    }

    public class ApplicationImportExternalErrorsDto
    {
        public string ExternalApplicationId { get; set; }
        public string ExternalProductId { get; set; }
        public Errors Errors { get; set; }
    }

    public class CMRequirement
    {
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Id { get; set; }
        public bool? NonCompliantWhenSettingIsNotFound { get; set; }
        public CMNoncomplianceSeverity? Severity { get; set; }
        public CMRequirementCategory? Category { get; set; }
        public string Operator { get; set; }
        public CMGLobalConditionType? Type { get; set; }
        public System.Collections.Generic.ICollection<string> CmRequirementValues { get; set; }
        public CMGlobalSettingReference CmGlobalSettingReference { get; set; }
    }

    public class Installer
    {
        public System.Collections.Generic.ICollection<CMContent> Contents { get; set; }
        public System.Collections.Generic.IDictionary<string, int> FilesCountPerContent { get; set; }
        public TordeNia.ConfigMgr.CMDetectionMethod DetectionMethod { get; set; }
        public CMScript DetectionScript { get; set; }
        public CMEnhancedDetectionMethod EnhancedDetectionMethod { get; set; }
        public int ExecuteTime { get; set; }
        public TordeNia.ConfigMgr.CMExecutionContext ExecutionContext { get; set; }
        public System.Collections.Generic.ICollection<CMExitCode> ExitCodes { get; set; }
        public string InstallCommandLine { get; set; }
        public CMContentRef InstallContent { get; set; }
        public string InstallFolder { get; set; }
        public System.Collections.Generic.ICollection<CMProcessInformation> InstallProcessDetection { get; set; }
        public int MaxExecuteTime { get; set; }
        public TordeNia.ConfigMgr.CMPostExecutionBehavior PostInstallBehavior { get; set; }
        public string ProductCode { get; set; }
        public string ProductVersion { get; set; }
        public bool? RedirectCommandLine { get; set; }
        public string RepairCommandLine { get; set; }
        public bool? RequiresLogon { get; set; }
        public bool RequiresUserInteraction { get; set; }
        public string SourceUpdateProductCode { get; set; }
        public TordeNia.ConfigMgr.CMInstallerTechnology Technology { get; set; }
        public string UninstallCommandLine { get; set; }
        public CMContentRef UninstallContent { get; set; }
        public string UninstallFolder { get; set; }
        public TordeNia.ConfigMgr.CMUninstallContentSetting UninstallSetting { get; set; }
        public TordeNia.ConfigMgr.CMUserInteractionMode UserInteractionMode { get; set; }
    }

    public class CMScript
    {
        public CMScriptLanguage? Language { get; set; }
        public bool? RunAs32Bit { get; set; }
        public string Text { get; set; }
    }

    public class CMEnhancedDetectionMethod
    {
        public string Xml { get; set; }
    }

    public class CMExitCode
    {
        public TordeNia.ConfigMgr.CMExitCodeClass Class { get; set; }
        public int Code { get; set; }
        public string Description { get; set; }
    }

    public class CMProcessInformation
    {
        public string DisplayName { get; set; }
        public string Name { get; set; }
    }

    public class CMGlobalSettingReference
    {
        public string AuthoringScopeId { get; set; }
        public string DataType { get; set; }
        public string LogicalName { get; set; }
        public CMConfigurationItemSettingMethodType? Method { get; set; }
        public string SettingLogicalName { get; set; }
        public CMConfigurationItemSettingSourceType? SettingSourceType { get; set; }
    }

    public enum CMAssignmentAction
    {
    }

    public enum CMAssignmentType
    {
    }

    public enum CMNoncomplianceSeverity
    {
    }

    public enum CMRequirementCategory
    {
    }

    public enum CMGLobalConditionType
    {
    }

    public enum CMConfigurationItemSettingMethodType
    {
    }

    public enum CMConfigurationItemSettingSourceType
    {
    }

    public enum CMScriptLanguage
    {
    }
}
