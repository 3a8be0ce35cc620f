using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.Migration
{
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMApplicationDto 
    {
        [JsonProperty("id", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public CMAppObjectId Id { get; set; }
        
        [JsonProperty("createdAt", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public DateTimeOffset CreatedAt { get; set; }
        
        [JsonProperty("lastModifiedAt", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public DateTimeOffset LastModifiedAt { get; set; }
        
        [JsonProperty("isDeleted", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsDeleted { get; set; }
        
        [JsonProperty("isMigratable", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool? IsMigratable { get; set; }
        
        [JsonProperty("applicabilityCondition", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ApplicabilityCondition { get; set; }
        
        [JsonProperty("categoryInstance_UniqueIDs", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string CategoryInstance_UniqueIDs { get; set; }
        
        [JsonProperty("cI_ID", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int CI_ID { get; set; }
        
        [JsonProperty("cI_UniqueID", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string CI_UniqueID { get; set; }
        
        [JsonProperty("ciType_ID", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int CiType_ID { get; set; }
        
        [JsonProperty("ciVersion", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int CiVersion { get; set; }
        
        [JsonProperty("configurationFlags", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int ConfigurationFlags { get; set; }
        
        [JsonProperty("createdBy", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string CreatedBy { get; set; }
        
        [JsonProperty("dateCreated", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public DateTimeOffset? DateCreated { get; set; }
        
        [JsonProperty("dateLastModified", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public DateTimeOffset? DateLastModified { get; set; }
        
        [JsonProperty("deploymentTypes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public System.Collections.Generic.ICollection<CMDeploymentType> DeploymentTypes { get; set; }
        
        [JsonProperty("displayInfo", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public System.Collections.Generic.ICollection<CMDisplayInfo> DisplayInfo { get; set; }
        
        [JsonProperty("effectiveDate", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public DateTimeOffset? EffectiveDate { get; set; }
        
        [JsonProperty("enabled", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool Enabled { get; set; }
        
        [JsonProperty("eulaAccepted", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int EulaAccepted { get; set; }
        
        [JsonProperty("eulaExists", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool EulaExists { get; set; }
        
        [JsonProperty("eulaSignoffDate", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public DateTimeOffset? EulaSignoffDate { get; set; }
        
        [JsonProperty("eulaSignoffUser", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string EulaSignoffUser { get; set; }
        
        [JsonProperty("featured", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int Featured { get; set; }
        
        [JsonProperty("hasContent", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool HasContent { get; set; }
        
        [JsonProperty("isBundle", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsBundle { get; set; }
        
        [JsonProperty("isDeployable", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsDeployable { get; set; }
        
        [JsonProperty("isDeployed", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsDeployed { get; set; }
        
        [JsonProperty("isDigest", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsDigest { get; set; }
        
        [JsonProperty("isEnabled", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsEnabled { get; set; }
        
        [JsonProperty("isExpired", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsExpired { get; set; }
        
        [JsonProperty("isHidden", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsHidden { get; set; }
        
        [JsonProperty("isLatest", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsLatest { get; set; }
        
        [JsonProperty("isQuarantined", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsQuarantined { get; set; }
        
        [JsonProperty("isSuperseded", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsSuperseded { get; set; }
        
        [JsonProperty("isSuperseding", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsSuperseding { get; set; }
        
        [JsonProperty("isUserDefined", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsUserDefined { get; set; }
        
        [JsonProperty("isVersionCompatible", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsVersionCompatible { get; set; }
        
        [JsonProperty("lastModifiedBy", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string LastModifiedBy { get; set; }
        
        [JsonProperty("logonRequirement", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int LogonRequirement { get; set; }
        
        [JsonProperty("manufacturer", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Manufacturer { get; set; }
        
        [JsonProperty("modelID", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int ModelID { get; set; }
        
        [JsonProperty("modelName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ModelName { get; set; }
        
        [JsonProperty("numberOfApplicationGroups", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfApplicationGroups { get; set; }
        
        [JsonProperty("numberOfDependentDTs", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfDependentDTs { get; set; }
        
        [JsonProperty("numberOfDependentTS", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfDependentTS { get; set; }
        
        [JsonProperty("numberOfDeployments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfDeployments { get; set; }
        
        [JsonProperty("numberOfDeploymentTypes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfDeploymentTypes { get; set; }
        
        [JsonProperty("numberOfDevicesWithApp", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfDevicesWithApp { get; set; }
        
        [JsonProperty("numberOfDevicesWithFailure", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfDevicesWithFailure { get; set; }
        
        [JsonProperty("numberOfSettings", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfSettings { get; set; }
        
        [JsonProperty("numberOfUsersWithApp", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfUsersWithApp { get; set; }
        
        [JsonProperty("numberOfUsersWithFailure", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfUsersWithFailure { get; set; }
        
        [JsonProperty("numberOfUsersWithRequest", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfUsersWithRequest { get; set; }
        
        [JsonProperty("numberOfVirtualEnvironments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public int? NumberOfVirtualEnvironments { get; set; }
        
        [JsonProperty("objectPath", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ObjectPath { get; set; }
        
        [JsonProperty("packageID", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string PackageID { get; set; }
        
        [JsonProperty("permittedUses", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int PermittedUses { get; set; }
        
        [JsonProperty("platformCategoryInstance_UniqueIDs", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string PlatformCategoryInstance_UniqueIDs { get; set; }
        
        [JsonProperty("platformType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int PlatformType { get; set; }
        
        [JsonProperty("sdmPackageLocalizedData", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public SMS_SDMPackageLocalizedData SdmPackageLocalizedData { get; set; }
        
        [JsonProperty("sdmPackageVersion", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int SdmPackageVersion { get; set; }
        
        [JsonProperty("securedScopeNames", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string SecuredScopeNames { get; set; }
        
        [JsonProperty("sedoObjectVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string SedoObjectVersion { get; set; }
        
        [JsonProperty("softwareVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string SoftwareVersion { get; set; }
        
        [JsonProperty("sourceCIVersion", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public int SourceCIVersion { get; set; }
        
        [JsonProperty("sourceModelName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string SourceModelName { get; set; }
        
        [JsonProperty("sourceSite", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string SourceSite { get; set; }
        
        [JsonProperty("summarizationTime", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public DateTimeOffset? SummarizationTime { get; set; }
        
        [JsonProperty("publisherVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string PublisherVersion { get; set; }

        [JsonProperty("deploymentInfo", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]

        public ICollection<CMDeploymentInfo> DeploymentInfo { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMContent 
    {
        [JsonProperty("files", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public System.Collections.Generic.ICollection<CMContentFile> Files { get; set; }
        
        [JsonProperty("id", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Id { get; set; }
        
        [JsonProperty("location", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Location { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMContentFile 
    {
        [JsonProperty("conflictingProcesses", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public System.Collections.Generic.ICollection<string> ConflictingProcesses { get; set; }
        
        [JsonProperty("hashes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public Hashes Hashes { get; set; }
        
        [JsonProperty("hash", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Hash { get; set; }
        
        [JsonProperty("hashAlgorithm", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public int? HashAlgorithm { get; set; }
        
        [JsonProperty("hashCalcFailed", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string HashCalcFailed { get; set; }
        
        [JsonProperty("icon", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Icon { get; set; }
        
        [JsonProperty("manufacturer", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Manufacturer { get; set; }
        
        [JsonProperty("name", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Name { get; set; }
        
        [JsonProperty("productCode", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ProductCode { get; set; }
        
        [JsonProperty("productLanguage", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public int? ProductLanguage { get; set; }
        
        [JsonProperty("productName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ProductName { get; set; }
        
        [JsonProperty("productVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ProductVersion { get; set; }
        
        [JsonProperty("size", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public long Size { get; set; }
        
        [JsonProperty("upgradeCode", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string UpgradeCode { get; set; }
        
        [JsonProperty("appAndFeature", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string AppAndFeature { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMContentRef 
    {
        [JsonProperty("id", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Id { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMDependency 
    {
        [JsonProperty("applicationAuthoringScopeId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ApplicationAuthoringScopeId { get; set; }
        
        [JsonProperty("applicationLogicalName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ApplicationLogicalName { get; set; }
        
        [JsonProperty("deploymentTypeAuthoringScopeId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string DeploymentTypeAuthoringScopeId { get; set; }
        
        [JsonProperty("deploymentTypeDesiredState", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public CMDeploymentTypeDesiredState? DeploymentTypeDesiredState { get; set; }
        
        [JsonProperty("deploymentTypeLogicalName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string DeploymentTypeLogicalName { get; set; }
        
        [JsonProperty("enforceDesiredState", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public bool? EnforceDesiredState { get; set; }
        
        [JsonProperty("priority", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]        
        public int? Priority { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMDependencyGroup 
    {
        [JsonProperty("dependencies", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public System.Collections.Generic.ICollection<CMDependency> Dependencies { get; set; }
        
        [JsonProperty("displayName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string DisplayName { get; set; }
        
        [JsonProperty("operator", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string Operator { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CMSupersedenceInfo 
    {
        [JsonProperty("applicationModelName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string ApplicationModelName { get; set; }
        
        [JsonProperty("deploymentTypeModelName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        
        public string DeploymentTypeModelName { get; set; }
        
        [JsonProperty("enforce", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool Enforce { get; set; }
        
        [JsonProperty("isActive", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        
        public bool IsActive { get; set; }
    }
}
