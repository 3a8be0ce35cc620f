using System;
using System.Collections.Generic;

namespace AlroRex.Cloud.Api.AppCat
{

    /// <summary>Define a draft for a public update.</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class DraftPublicUpdateDto 
    {
   
        [Newtonsoft.Json.JsonPropertyAttribute("alwaysExcludeAutoPublish", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool AlwaysExcludeAutoPublish { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("architecture", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("capability", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BinaryCapability Capability { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; } 
   
   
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
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("dependencies", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> Dependencies { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("enforcedUninstallArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string EnforcedUninstallArgument { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("exclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Exclude { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("excludeIntuneUpdates", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool ExcludeIntuneUpdates { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("fileModified", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime FileModified { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("id", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid Id { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("include", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Include { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("includeIntuneUpdates", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IncludeIntuneUpdates { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("installContext", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<InstallationBehavior> InstallContext { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("installerType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("kbArticleId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string KbArticleId { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("killProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> KillProcessList { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("language", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Language { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("lastUpdated", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime LastUpdated { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("mcpDefaultEnabled", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string McpDefaultEnabled { get; set; } 
   
   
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
   
        [Newtonsoft.Json.JsonPropertyAttribute("noScriptRunner", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool NoScriptRunner { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("originalTitle", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginalTitle { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("originUri", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginUri { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPreScriptPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPreScriptPath { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPreScriptDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPreScriptDescription { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPreScriptArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPreScriptArgument { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPostScriptPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPostScriptPath { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPostScriptDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPostScriptDescription { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPostScriptArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPostScriptArgument { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("regexAppToSearch", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RegexAppToSearch { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("registryDetectionActions", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<RegistryDetectionEntry> RegistryDetectionActions { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("requiresManualDownload", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiresManualDownload { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("returnCodeList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCode> ReturnCodeList { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("publicationState", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PublicationState PublicationState { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("scupDigest", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ScupDigest { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("securityBulletinId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SecurityBulletinId { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("selfUpdaterActions", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<SelfUpdaterAction> SelfUpdaterActions { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("hashAlgorithms", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public HashAlgorithms HashAlgorithms { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("shA1Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ShA1Hash { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("shA256Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ShA256Hash { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("shortcutFileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ShortcutFileName { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("silentUninstallArg", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SilentUninstallArg { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("size", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public double Size { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("skipMsiCodeValidation", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SkipMsiCodeValidation { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("skipProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> SkipProcessList { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("skipRegistryKeyValidation", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SkipRegistryKeyValidation { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchExclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchExclude { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchInclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchInclude { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchTarget", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public SqlSearchTarget SqlSearchTarget { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("sqlSearchVersionInclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchVersionInclude { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFile> UpdateFiles { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("userSubmittedFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UserSubmittedFile> UserSubmittedFiles { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("supersededBy", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> SupersededBy { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("supportsLogging", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SupportsLogging { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("supportUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SupportUrl { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("systemComponent", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<int> SystemComponent { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("uninstallUseMainFile", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool UninstallUseMainFile { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("updateClassification", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateClassification UpdateClassification { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("updateDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateDescription { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("updateVersion", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateVersion { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("useUninstallString", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool UseUninstallString { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("stubInstaller", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool StubInstaller { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("disableUninstall", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool DisableUninstall { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("macOSProperties", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public MacOSProperties MacOSProperties { get; set; }
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("detectionRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DetectionRules DetectionRules { get; set; }
    }

}
