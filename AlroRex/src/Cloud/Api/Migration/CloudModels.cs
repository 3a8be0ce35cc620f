using System;
using System.Collections.Generic;
using PelbeFen;
using System.CodeDom.Compiler;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using AlroRex.Cloud.Api.Migration;
using AlroRex.Cloud.Api.StorageUpload;
using Newtonsoft.Json.Linq;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Net.Http;

namespace AlroRex.Cloud.Api.Migration
{
    using System = global::System;

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    
    public class UpdateEntity 
    {
        [JsonProperty("architecture", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }
        [JsonProperty("capability", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public BinaryCapability Capability { get; set; }
        [JsonProperty("cmdArguments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? CmdArguments { get; set; }
        [JsonProperty("cmdDefaultResult", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? CmdDefaultResult { get; set; }
        [JsonProperty("cmdProgram", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? CmdProgram { get; set; }
        [JsonProperty("cmdRebootByDefault", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool CmdRebootByDefault { get; set; }
        [JsonProperty("cveId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string>? CveId { get; set; }

        [JsonProperty("exclude", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? Exclude { get; set; }

        [JsonProperty("id", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }

        [JsonProperty("include", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? Include { get; set; }
        [JsonProperty("installContext", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public InstallationBehavior InstallContext { get; set; }
        [JsonProperty("installerType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }
        [JsonProperty("kbArticleId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? KbArticleId { get; set; }
        [JsonProperty("killProcessList", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string>? KillProcessList { get; set; }

        [JsonProperty("language", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Language { get; set; }

        [JsonProperty("moreInfoUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string MoreInfoUrl { get; set; }

        [JsonProperty("msiCommandLine", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string MsiCommandLine { get; set; }

        [JsonProperty("msiFile", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string MsiFile { get; set; }
        [JsonProperty("msiProductCode", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? MsiProductCode { get; set; }
        [JsonProperty("mspCommandLine", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? MspCommandLine { get; set; }

        [JsonProperty("mspFile", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? MspFile { get; set; }
        [JsonProperty("mspProductCode", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? MspProductCode { get; set; }
        [JsonProperty("msrcSeverity", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public Severity MsrcSeverity { get; set; }
        [JsonProperty("originalTitle", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? OriginalTitle { get; set; }

        [JsonProperty("originUri", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? OriginUri { get; set; }

        [JsonProperty("productSplit", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? ProductSplit { get; set; }
        [JsonProperty("publicationState", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public PublicationState PublicationState { get; set; }
        [JsonProperty("returnCodes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCodeEntity>? ReturnCodes { get; set; }
        [JsonProperty("scupDigest", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? ScupDigest { get; set; }
        [JsonProperty("securityBulletinId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? SecurityBulletinId { get; set; }

        [JsonProperty("hashAlgorithms", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public HashAlgorithms4 HashAlgorithms { get; set; }

        [JsonProperty("shA1Hash", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? ShA1Hash { get; set; }

        [JsonProperty("shA256Hash", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? ShA256Hash { get; set; }
        [JsonProperty("shortcutFileName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string>? ShortcutFileName { get; set; }
        [JsonProperty("size", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public double Size { get; set; }
        [JsonProperty("skipProcessList", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string>? SkipProcessList { get; set; }
        [JsonProperty("state", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public UpdateState? State { get; set; }

        [JsonProperty("sqlSearchExclude", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? SqlSearchExclude { get; set; }

        [JsonProperty("sqlSearchInclude", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? SqlSearchInclude { get; set; }
        [JsonProperty("sqlSearchTarget", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public SqlSearchTarget SqlSearchTarget { get; set; }

        [JsonProperty("sqlSearchVersionInclude", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? SqlSearchVersionInclude { get; set; }
        [JsonProperty("supersededBy", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? SupersededBy { get; set; }
        [JsonProperty("supportsLogging", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool SupportsLogging { get; set; }

        [JsonProperty("supportUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? SupportUrl { get; set; }

        [JsonProperty("silentUninstallArg", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? SilentUninstallArg { get; set; }
        [JsonProperty("updateClassification", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public UpdateClassification UpdateClassification { get; set; }
        [JsonProperty("updateDescription", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? UpdateDescription { get; set; }

        [JsonProperty("updateVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? UpdateVersion { get; set; }
        
        [JsonProperty("customUninstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto? CustomUninstallScript { get; set; }

        [JsonProperty("psadtVersion", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public PsadtContentVersion PsadtVersion { get; set; }

        [JsonProperty("updateFiles", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFileEntity>? UpdateFiles { get; set; }
        [JsonProperty("detectionRules", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public DetectionRulesEntity? DetectionRules { get; set; }
    }
}

namespace AlroRex.Cloud.Api.Migration
{
    using System = global::System;


    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class UserNotificationPolicyDto 
    {
        [JsonProperty("deferPolicy", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public DeferralPolicyDto? DeferPolicy { get; set; }
        [JsonProperty("focusAssistPolicy", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public FocusAssistPolicy FocusAssistPolicy { get; set; }
        [JsonProperty("policy", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public NotificationPolicy Policy { get; set; }
        [JsonProperty("timeOut", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int TimeOut { get; set; }
        [JsonProperty("timeOutUseMaxRuntime", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool TimeOutUseMaxRuntime { get; set; }
    }
}

namespace AlroRex.Cloud.Api.Migration
{
    using System = global::System;

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class Vendor 
    {
        [JsonProperty("id", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }

        [JsonProperty("previousEUId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? PreviousEUId { get; set; }

        [JsonProperty("vendorName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string VendorName { get; set; }
        [JsonProperty("catalogFeedType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public CatalogFeedType CatalogFeedType { get; set; }
        [JsonProperty("customerId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid CustomerId { get; set; }
    }

}

namespace AlroRex.Cloud.Api.Migration
{
    using System = global::System;

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class VendorResponseDto 
    {
        [JsonProperty("vendorId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid VendorId { get; set; }

        [JsonProperty("vendorName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string VendorName { get; set; }
    }
}

namespace AlroRex.Cloud.Api.Migration
{
    using System = global::System;

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class UpdateFileEntity
    {
        [JsonProperty("sha1Hash", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? Sha1Hash { get; set; }

        [JsonProperty("sha256Hash", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? Sha256Hash { get; set; }
        [JsonProperty("fileName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string? FileName { get; set; }

        [JsonProperty("fileType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public UpdateFileType FileType { get; set; }
        [JsonProperty("fileSize", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public long FileSize { get; set; }
    }

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class Errors 
    {
        [JsonProperty("Unknown", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string Unknown { get; set; }
        [JsonProperty("HashMismatch", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string HashMismatch { get; set; }
        [JsonProperty("FileMissing", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string FileMissing { get; set; }
        [JsonProperty("FileAccessDenied", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string FileAccessDenied { get; set; }
        [JsonProperty("RevisionMismatch", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string RevisionMismatch { get; set; }
        [JsonProperty("ServiceUnavailable", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string ServiceUnavailable { get; set; }
        [JsonProperty("MissingInstaller", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string MissingInstaller { get; set; }
        [JsonProperty("MissingContent", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string MissingContent { get; set; }
        [JsonProperty("IsRetired", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string IsRetired { get; set; }
    }

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class Hashes 
    {
        [JsonProperty("SHA256", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string SHA256 { get; set; }
        [JsonProperty("SHA1", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string SHA1 { get; set; }
        [JsonProperty("SCUPDigest", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string SCUPDigest { get; set; }
    }

    [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class Errors2 
    {
        [JsonProperty("Unknown", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string Unknown { get; set; }
        [JsonProperty("HashMismatch", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string HashMismatch { get; set; }
        [JsonProperty("FileMissing", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string FileMissing { get; set; }
        [JsonProperty("FileAccessDenied", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string FileAccessDenied { get; set; }
        [JsonProperty("RevisionMismatch", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string RevisionMismatch { get; set; }
        [JsonProperty("ServiceUnavailable", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string ServiceUnavailable { get; set; }
        [JsonProperty("MissingInstaller", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string MissingInstaller { get; set; }
        [JsonProperty("MissingContent", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string MissingContent { get; set; }
        [JsonProperty("IsRetired", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public string IsRetired { get; set; }
    }
}
