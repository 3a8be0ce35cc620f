using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net.Http;
using System.CodeDom.Compiler;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

#pragma warning disable // Disable all warnings

namespace AlroRex.Cloud.Api.Settings
{
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class GetIntuneDeploymentDto 
    {
        [JsonProperty("deploymentId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string DeploymentId { get; set; }
    
        [JsonProperty("name", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Name { get; set; }
    
        [JsonProperty("appName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AppName { get; set; }
    
        [JsonProperty("removeDesktopShortcuts", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool RemoveDesktopShortcuts { get; set; }
    
        [JsonProperty("vendorName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string VendorName { get; set; }
    
        [JsonProperty("vendor", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public VendorResponseDto Vendor { get; set; }
    
        [JsonProperty("language", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Language { get; set; }
    
        [JsonProperty("architecture", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }
    
        [JsonProperty("dateCreatedUtc", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset DateCreatedUtc { get; set; }
    
        [JsonProperty("productId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ProductId { get; set; }
    
        [JsonProperty("iconUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string IconUrl { get; set; }
    
        [JsonProperty("catalogFeedType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public CatalogFeedType CatalogFeedType { get; set; }
    
        [JsonProperty("status", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public DeploymentResult Status { get; set; }
    
        [JsonProperty("pendingDeploymentExists", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool PendingDeploymentExists { get; set; }
    
        [JsonProperty("editForbidden", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool EditForbidden { get; set; }
    
        [JsonProperty("retryInProgress", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool RetryInProgress { get; set; }
    
        [JsonProperty("syncOnHold", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool SyncOnHold { get; set; }
    
        [JsonProperty("allowAvailableUninstall", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool AllowAvailableUninstall { get; set; }
    
        [JsonProperty("deploymentStatus", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public DeploymentStatusType DeploymentStatus { get; set; }
    
        [JsonProperty("createWithDelay", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool CreateWithDelay { get; set; }
    
        [JsonProperty("ringsEnabled", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool RingsEnabled { get; set; }
    
        [JsonProperty("warningMessages", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> WarningMessages { get; set; }
    
        [JsonProperty("sourceCustomerId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? SourceCustomerId { get; set; }
    
        [JsonProperty("parentDeploymentIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ParentDeploymentIds { get; set; }
    
        [JsonProperty("childDeployments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<IntuneDeploymentDtoBase> ChildDeployments { get; set; }
    
        [JsonProperty("parentDeployments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<IntuneDeploymentDtoBase> ParentDeployments { get; set; }
    
        [JsonProperty("appSetId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AppSetId { get; set; }
    
        [JsonProperty("installContext", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public InstallationBehavior? InstallContext { get; set; }
    
        [JsonProperty("revisionId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int RevisionId { get; set; }
    
        [JsonProperty("lastActionType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public DeploymentActionType LastActionType { get; set; }
    
        [JsonProperty("errorMessages", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ErrorMessages { get; set; }
    
        [JsonProperty("installerType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }
    
        [JsonProperty("customPreInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreInstallScript { get; set; }
    
        [JsonProperty("customPreUnInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreUnInstallScript { get; set; }
    
        [JsonProperty("customPostInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostInstallScript { get; set; }
    
        [JsonProperty("customPostUnInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostUnInstallScript { get; set; }
    
        [JsonProperty("recommendedPreInstallScriptConfig", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public VelverenScriptConfigDto RecommendedPreInstallScriptConfig { get; set; }
    
        [JsonProperty("recommendedPostInstallScriptConfig", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public VelverenScriptConfigDto RecommendedPostInstallScriptConfig { get; set; }
    
        [JsonProperty("additionalArgument", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AdditionalArgument { get; set; }
    
        [JsonProperty("installLoggingPath", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string InstallLoggingPath { get; set; }
    
        [JsonProperty("builtInUpdate", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public BuiltInUpdate BuiltInUpdate { get; set; }
    
        [JsonProperty("version", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Version { get; set; }
    
        [JsonProperty("userDeletedConflictingProcesses", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> UserDeletedConflictingProcesses { get; set; }
    
        [JsonProperty("userAddedConflictingProcesses", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> UserAddedConflictingProcesses { get; set; }
    
        [JsonProperty("blockingProcessManagementPolicy", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public BlockingProcessManagementPolicyDto BlockingProcessManagementPolicy { get; set; }
    
        [JsonProperty("additionalFiles", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentFileDto> AdditionalFiles { get; set; }
    
        [JsonProperty("osType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public OSType OsType { get; set; }
    
        [JsonProperty("assignments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentAssignmentsDto> Assignments { get; set; }
    
        [JsonProperty("rings", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<GetDeploymentRingDto> Rings { get; set; }
    
        [JsonProperty("copyForwardAssignments", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool CopyForwardAssignments { get; set; }
    
        [JsonProperty("roleScopeTags", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<RoleScopeTagDto> RoleScopeTags { get; set; }
    
        [JsonProperty("categories", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<CategoryDto> Categories { get; set; }
    
        [JsonProperty("espProfiles", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<EspProfileDto> EspProfiles { get; set; }
    
        [JsonProperty("isLoB", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsLoB { get; set; }
    
        [JsonProperty("returnCodes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCode> ReturnCodes { get; set; }
    
        [JsonProperty("appVersionsRetention", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int AppVersionsRetention { get; set; }
    }
    
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class InstallTimeSettings 
    {
        [JsonProperty("availableASAP", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool AvailableASAP { get; set; }
    
        [JsonProperty("availabilityDate", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset? AvailabilityDate { get; set; }
    
        [JsonProperty("deadlineASAP", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool DeadlineASAP { get; set; }
    
        [JsonProperty("deadLineDate", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset? DeadLineDate { get; set; }
    
        [JsonProperty("useLocalTime", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool UseLocalTime { get; set; }
    }
    
    /// <summary>
    /// This is the model used to store the applications assignments.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class IntuneAssignment 
    {
        [JsonProperty("id", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }
    
        [JsonProperty("intuneId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string IntuneId { get; set; }
    
        [JsonProperty("intent", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public InstallationIntent Intent { get; set; }
    
        [JsonProperty("target", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public AssignmentTarget Target { get; set; }
    
        [JsonProperty("settings", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public AssignmentSettings Settings { get; set; }
    }
    
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class License 
    {
        [JsonProperty("licenseId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string LicenseId { get; set; }
    
        [JsonProperty("contactName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string ContactName { get; set; }
    
        [JsonProperty("companyName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CompanyName { get; set; }
    
        [JsonProperty("contactEmail", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string ContactEmail { get; set; }
    
        [JsonProperty("devicesCount", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int DevicesCount { get; set; }
    
        [JsonProperty("expirationDate", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset ExpirationDate { get; set; }
    
        [JsonProperty("isActive", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool IsActive { get; set; }
    
        [JsonProperty("subscriptionLevel", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public CustomerLicense SubscriptionLevel { get; set; }
    
        [JsonProperty("suspendedNote", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string SuspendedNote { get; set; }
    
        [JsonProperty("isSuspended", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool IsSuspended { get; set; }
    
        [JsonProperty("type", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public CustomerType Type { get; set; }
    
        [JsonProperty("customerPortalId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomerPortalId { get; set; }
    
        [JsonProperty("methodCrmId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public int? MethodCrmId { get; set; }
    
        [JsonProperty("remainingDays", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int RemainingDays { get; set; }
    
        [JsonProperty("inheritedFrom", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? InheritedFrom { get; set; }
    }
    
    /// <summary>
    /// Model class for Remove Legacy Branding API.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class RemoveLegacyBrandingDto 
    {
        [JsonProperty("brandingAppIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string BrandingAppIds { get; set; }
    }
    
    /// <summary>
    /// Model class for License Renewal API.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class RenewLicenseDto 
    {
        [JsonProperty("licenseSubTypes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<EnvironmentLicenseSubType> LicenseSubTypes { get; set; }
    }
    
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class RestartSettings 
    {
        [JsonProperty("gracePeriodInMinutes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public int? GracePeriodInMinutes { get; set; }
    
        [JsonProperty("countdownDisplayBeforeRestartInMinutes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public int? CountdownDisplayBeforeRestartInMinutes { get; set; }
    
        [JsonProperty("restartNotificationSnoozeDurationInMinutes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public int? RestartNotificationSnoozeDurationInMinutes { get; set; }
    }
    
    /// <summary>
    /// Model class for SubLicense object.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class SubLicenseDto 
    {
        [JsonProperty("licenseSubType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public EnvironmentLicenseSubType LicenseSubType { get; set; }
    
        [JsonProperty("isTrial", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool IsTrial { get; set; }
    
        [JsonProperty("applyingDate", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset ApplyingDate { get; set; }
    
        [JsonProperty("expirationDate", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset ExpirationDate { get; set; }
    }
    
    /// <summary>
    /// Model class for License state retrieval API.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class SubLicenseStateDto 
    {
        [JsonProperty("isActive", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool IsActive { get; set; }
    
        [JsonProperty("isTrial", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsTrial { get; set; }
    }
    
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class SyncScheduleConfigurationsSeedDataDto 
    {
        [JsonProperty("syncTimeInUtc", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset SyncTimeInUtc { get; set; }
    }
    
    /// <summary>
    /// Model class for Upsert Branding API.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class UpsertBrandingDto 
    {
        [JsonProperty("brandingId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string BrandingId { get; set; }
    
        [JsonProperty("appName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AppName { get; set; }
    
        [JsonProperty("connectionId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ConnectionId { get; set; }
    
        [JsonProperty("imageName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string ImageName { get; set; }
    }
    
    /// <summary>
    /// Dto consisting of the schedule configuration per platform.
    /// </summary>
    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class Response 
    {
        [JsonProperty("Windows", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public long Windows { get; set; }
    
        [JsonProperty("MacOS", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public long MacOS { get; set; }
    }
}
