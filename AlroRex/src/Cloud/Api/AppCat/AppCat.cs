namespace AlroRex.Cloud.Api.AppCat
{
    using System = global::System;
    using AlroRex.Cloud.Api.StorageUpload;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateDto 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("architecture", Required = Newtonsoft.Json.Required.Always)]
        public RequirementArchitecture Architecture { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("capability", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BinaryCapability Capability { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdArguments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdArguments { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdDefaultResult", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdDefaultResult { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdProgram", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdProgram { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdRebootByDefault", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CmdRebootByDefault { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cveId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> CveId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("exclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Exclude { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("id", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("include", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string Include { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("installContext", Required = Newtonsoft.Json.Required.Always)]
        public InstallationBehavior InstallContext { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("installerType", Required = Newtonsoft.Json.Required.Always)]
        public InstallerType InstallerType { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("kbArticleId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string KbArticleId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("killProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> KillProcessList { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("language", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string Language { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("moreInfoUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MoreInfoUrl { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msiCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiCommandLine { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msiFile", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiFile { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msiProductCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> MsiProductCode { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("mspCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MspCommandLine { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("mspFile", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MspFile { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("mspProductCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> MspProductCode { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msrcSeverity", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Severity MsrcSeverity { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("originalTitle", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginalTitle { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("originUri", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginUri { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("productSplit", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ProductSplit { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("publicationState", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PublicationState PublicationState { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("returnCodes", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCodeDto> ReturnCodes { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("scupDigest", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string ScupDigest { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("securityBulletinId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SecurityBulletinId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("shA1Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ShA1Hash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("shA256Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ShA256Hash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("shortcutFileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ShortcutFileName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("size", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public double Size { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("skipProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> SkipProcessList { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("state", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateState? State { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchExclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchExclude { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchInclude", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string SqlSearchInclude { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchTarget", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public SqlSearchTarget SqlSearchTarget { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchVersionInclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchVersionInclude { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("supersededBy", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> SupersededBy { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("supportsLogging", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SupportsLogging { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("supportUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SupportUrl { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("silentUninstallArg", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SilentUninstallArg { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateClassification", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateClassification UpdateClassification { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateDescription { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateVersion", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string UpdateVersion { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("customUninstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomUninstallScript { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("psadtVersion", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PsadtContentVersion PsadtVersion { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFileDto> UpdateFiles { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("detectionRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DetectionRulesDto DetectionRules { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("storageFilePath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string StorageFilePath { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("customRequirements", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomRequirementsDto CustomRequirements { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("hashAlgorithms", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public HashAlgorithms4 HashAlgorithms { get; set; } = new HashAlgorithms4();
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateFile 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("sha1Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Sha1Hash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string FileName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateFileType FileType { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileState", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateState FileState { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("isDraft", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsDraft { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileSize", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long FileSize { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateFileDto 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("sha1Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Sha1Hash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string FileName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateFileType FileType { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileSize", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long FileSize { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateInsight 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("updateId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid UpdateId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("productId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid ProductId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("iconURL", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string IconURL { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("isManaged", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsManaged { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateProductIds 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("updateIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> UpdateIds { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("productIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> ProductIds { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateVersionDto 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("productId", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.Guid ProductId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateId", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.Guid UpdateId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("installerType", Required = Newtonsoft.Json.Required.Always)]
        public InstallerType InstallerType { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("killProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> KillProcessList { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msiCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiCommandLine { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msiFile", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiFile { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("msiProductCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> MsiProductCode { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("mspCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MspCommandLine { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("mspFile", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MspFile { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("mspProductCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> MspProductCode { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("scupDigest", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string ScupDigest { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("shA1Hash", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string ShA1Hash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("shA256Hash", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string ShA256Hash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("size", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public double Size { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchInclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchInclude { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("silentUninstallArg", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SilentUninstallArg { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFileDto> UpdateFiles { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdArguments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdArguments { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdDefaultResult", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdDefaultResult { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdProgram", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdProgram { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("cmdRebootByDefault", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<bool> CmdRebootByDefault { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateVersion", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string UpdateVersion { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("customUninstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomUninstallScript { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("psadtVersion", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PsadtContentVersion PsadtVersion { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("catalogFeedType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CatalogFeedType CatalogFeedType { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("detectionRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DetectionRulesDto DetectionRules { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("returnCodes", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCodeDto> ReturnCodes { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("customRequirements", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomRequirementsDto CustomRequirements { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("hashAlgorithms", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public HashAlgorithms5 HashAlgorithms { get; set; } = new HashAlgorithms5();
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UserSubmittedFile 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("fileHash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string FileHash { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string FileName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateFileType FileType { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("fileSize", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long FileSize { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class VariantSearchDto 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("displayName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string DisplayName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("iconName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string IconName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("vendorName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string VendorName { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("variant", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateDeploymentDto Variant { get; set; }
    }
}
