namespace AlroRex.Cloud.Api.AppCat
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class Update
    {
        [Newtonsoft.Json.JsonProperty("alwaysExcludeAutoPublish", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool AlwaysExcludeAutoPublish { get; set; }

        [Newtonsoft.Json.JsonProperty("architecture", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }

        [Newtonsoft.Json.JsonProperty("capability", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BinaryCapability Capability { get; set; }

        [Newtonsoft.Json.JsonProperty("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; }

        [Newtonsoft.Json.JsonProperty("cmdArguments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdArguments { get; set; }

        [Newtonsoft.Json.JsonProperty("cmdDefaultResult", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdDefaultResult { get; set; }

        [Newtonsoft.Json.JsonProperty("cmdProgram", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdProgram { get; set; }

        [Newtonsoft.Json.JsonProperty("cmdRebootByDefault", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CmdRebootByDefault { get; set; }

        [Newtonsoft.Json.JsonProperty("cveId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> CveId { get; set; }

        [Newtonsoft.Json.JsonProperty("dependencies", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> Dependencies { get; set; }

        [Newtonsoft.Json.JsonProperty("enforcedUninstallArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string EnforcedUninstallArgument { get; set; }

        [Newtonsoft.Json.JsonProperty("exclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Exclude { get; set; }

        [Newtonsoft.Json.JsonProperty("excludeIntuneUpdates", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool ExcludeIntuneUpdates { get; set; }

        [Newtonsoft.Json.JsonProperty("fileModified", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime FileModified { get; set; }

        [Newtonsoft.Json.JsonProperty("id", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }

        [Newtonsoft.Json.JsonProperty("isDraft", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsDraft { get; set; }

        [Newtonsoft.Json.JsonProperty("include", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Include { get; set; }

        [Newtonsoft.Json.JsonProperty("includeIntuneUpdates", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IncludeIntuneUpdates { get; set; }

        [Newtonsoft.Json.JsonProperty("installContext", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallationBehavior? InstallContext { get; set; }

        [Newtonsoft.Json.JsonProperty("installerType", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }

        [Newtonsoft.Json.JsonProperty("kbArticleId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string KbArticleId { get; set; }

        [Newtonsoft.Json.JsonProperty("killProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> KillProcessList { get; set; }

        [Newtonsoft.Json.JsonProperty("language", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Language { get; set; }

        [Newtonsoft.Json.JsonProperty("lastUpdated", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime LastUpdated { get; set; }

        [Newtonsoft.Json.JsonProperty("loggingSwitch", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string LoggingSwitch { get; set; }

        [Newtonsoft.Json.JsonProperty("mcpDefaultEnabled", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string McpDefaultEnabled { get; set; }

        [Newtonsoft.Json.JsonProperty("moreInfoUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MoreInfoUrl { get; set; }

        [Newtonsoft.Json.JsonProperty("msiCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiCommandLine { get; set; }

        [Newtonsoft.Json.JsonProperty("msiFile", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiFile { get; set; }

        [Newtonsoft.Json.JsonProperty("msiProductCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? MsiProductCode { get; set; }

        [Newtonsoft.Json.JsonProperty("mspCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MspCommandLine { get; set; }

        [Newtonsoft.Json.JsonProperty("mspFile", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MspFile { get; set; }

        [Newtonsoft.Json.JsonProperty("mspProductCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? MspProductCode { get; set; }

        [Newtonsoft.Json.JsonProperty("msrcSeverity", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Severity MsrcSeverity { get; set; }

        [Newtonsoft.Json.JsonProperty("noScriptRunner", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool NoScriptRunner { get; set; }

        [Newtonsoft.Json.JsonProperty("originalTitle", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginalTitle { get; set; }

        [Newtonsoft.Json.JsonProperty("originUri", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginUri { get; set; }

        [Newtonsoft.Json.JsonProperty("preinstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string PreinstallScript { get; set; }

        [Newtonsoft.Json.JsonProperty("recommendedPreScriptPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPreScriptPath { get; set; }

        [Newtonsoft.Json.JsonProperty("recommendedPreScriptDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPreScriptDescription { get; set; }

        [Newtonsoft.Json.JsonProperty("recommendedPreScriptArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPreScriptArgument { get; set; }

        [Newtonsoft.Json.JsonProperty("recommendedPostScriptPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPostScriptPath { get; set; }

        [Newtonsoft.Json.JsonProperty("recommendedPostScriptDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPostScriptDescription { get; set; }

        [Newtonsoft.Json.JsonProperty("recommendedPostScriptArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecommendedPostScriptArgument { get; set; }

        [Newtonsoft.Json.JsonProperty("regexAppToSearch", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RegexAppToSearch { get; set; }

        [Newtonsoft.Json.JsonProperty("registryDetectionActions", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<RegistryDetectionEntry> RegistryDetectionActions { get; set; }

        [Newtonsoft.Json.JsonProperty("requiredPreScriptPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiredPreScriptPath { get; set; }

        [Newtonsoft.Json.JsonProperty("requiredPreScriptDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiredPreScriptDescription { get; set; }

        [Newtonsoft.Json.JsonProperty("requiredPreScriptArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiredPreScriptArgument { get; set; }

        [Newtonsoft.Json.JsonProperty("requiredPostScriptPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiredPostScriptPath { get; set; }

        [Newtonsoft.Json.JsonProperty("requiredPostScriptDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiredPostScriptDescription { get; set; }

        [Newtonsoft.Json.JsonProperty("requiredPostScriptArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiredPostScriptArgument { get; set; }

        [Newtonsoft.Json.JsonProperty("requiresManualDownload", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RequiresManualDownload { get; set; }

        [Newtonsoft.Json.JsonProperty("requireReupload", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> RequireReupload { get; set; }

        [Newtonsoft.Json.JsonProperty("returnCodeList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCode> ReturnCodeList { get; set; }

        [Newtonsoft.Json.JsonProperty("productSplit", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ProductSplit { get; set; }

        [Newtonsoft.Json.JsonProperty("publicationState", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PublicationState PublicationState { get; set; }

        [Newtonsoft.Json.JsonProperty("scupDigest", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ScupDigest { get; set; }

        [Newtonsoft.Json.JsonProperty("securityBulletinId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SecurityBulletinId { get; set; }

        [Newtonsoft.Json.JsonProperty("selfUpdaterActions", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<SelfUpdaterAction> SelfUpdaterActions { get; set; }

        [Newtonsoft.Json.JsonProperty("hashAlgorithms", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public HashAlgorithms3 HashAlgorithms { get; set; }

        [Newtonsoft.Json.JsonProperty("shA1Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ShA1Hash { get; set; }

        [Newtonsoft.Json.JsonProperty("shA256Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ShA256Hash { get; set; }

        [Newtonsoft.Json.JsonProperty("shortcutFileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ShortcutFileName { get; set; }

        [Newtonsoft.Json.JsonProperty("silentUninstallArg", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SilentUninstallArg { get; set; }

        [Newtonsoft.Json.JsonProperty("size", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public double Size { get; set; }

        [Newtonsoft.Json.JsonProperty("skipMsiCodeValidation", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SkipMsiCodeValidation { get; set; }

        [Newtonsoft.Json.JsonProperty("skipProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> SkipProcessList { get; set; }

        [Newtonsoft.Json.JsonProperty("skipRegistryKeyValidation", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SkipRegistryKeyValidation { get; set; }

        [Newtonsoft.Json.JsonProperty("sqlSearchExclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchExclude { get; set; }

        [Newtonsoft.Json.JsonProperty("sqlSearchInclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchInclude { get; set; }

        [Newtonsoft.Json.JsonProperty("sqlSearchTarget", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public SqlSearchTarget SqlSearchTarget { get; set; }

        [Newtonsoft.Json.JsonProperty("sqlSearchVersionInclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchVersionInclude { get; set; }

        [Newtonsoft.Json.JsonProperty("productCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ProductCode { get; set; }

        [Newtonsoft.Json.JsonProperty("state", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateState State { get; set; }

        [Newtonsoft.Json.JsonProperty("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFile> UpdateFiles { get; set; }

        [Newtonsoft.Json.JsonProperty("userSubmittedFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UserSubmittedFile> UserSubmittedFiles { get; set; }

        [Newtonsoft.Json.JsonProperty("supersededBy", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? SupersededBy { get; set; }

        [Newtonsoft.Json.JsonProperty("supportsLogging", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SupportsLogging { get; set; }

        [Newtonsoft.Json.JsonProperty("supportUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SupportUrl { get; set; }

        [Newtonsoft.Json.JsonProperty("systemComponent", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? SystemComponent { get; set; }

        [Newtonsoft.Json.JsonProperty("title", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Title { get; set; }

        [Newtonsoft.Json.JsonProperty("uninstallUseMainFile", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool UninstallUseMainFile { get; set; }

        [Newtonsoft.Json.JsonProperty("updateClassification", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateClassification UpdateClassification { get; set; }

        [Newtonsoft.Json.JsonProperty("updateDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateDescription { get; set; }

        [Newtonsoft.Json.JsonProperty("updateVersion", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateVersion { get; set; }

        [Newtonsoft.Json.JsonProperty("useUninstallString", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool UseUninstallString { get; set; }

        [Newtonsoft.Json.JsonProperty("customUninstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomUninstallScript { get; set; }

        [Newtonsoft.Json.JsonProperty("psadtVersion", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PsadtContentVersion PsadtVersion { get; set; }

        [Newtonsoft.Json.JsonProperty("macOSProperties", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public MacOSProperties MacOSProperties { get; set; }

        [Newtonsoft.Json.JsonProperty("detectionRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DetectionRules DetectionRules { get; set; }

        [Newtonsoft.Json.JsonProperty("certificateThumbprint", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CertificateThumbprint { get; set; }
        
        [Newtonsoft.Json.JsonProperty("runAs32On64", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool RunAs32On64 { get; set; }

        [Newtonsoft.Json.JsonProperty("storageFilePath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string StorageFilePath { get; set; }

        [Newtonsoft.Json.JsonProperty("applicableArchitectures", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public ApplicableArchitecture? ApplicableArchitectures { get; set; }

        [Newtonsoft.Json.JsonProperty("windowsOSVersion", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public WindowsOSVersion? WindowsOSVersion { get; set; }

        [Newtonsoft.Json.JsonProperty("minimumNumberOfProcessors", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? MinimumNumberOfProcessors { get; set; }

        [Newtonsoft.Json.JsonProperty("minimumMemoryInMB", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? MinimumMemoryInMB { get; set; }

        [Newtonsoft.Json.JsonProperty("minimumCpuSpeedInMHz", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? MinimumCpuSpeedInMHz { get; set; }

        [Newtonsoft.Json.JsonProperty("requirementFileRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<FileRuleInfo> RequirementFileRules { get; set; }

        [Newtonsoft.Json.JsonProperty("requirementRegistryRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<RegistryRuleInfo> RequirementRegistryRules { get; set; }

        [Newtonsoft.Json.JsonProperty("requirementsScriptRules", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ScriptRuleInfo> RequirementsScriptRules { get; set; }

        [Newtonsoft.Json.JsonProperty("stubInstaller", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool StubInstaller { get; set; }

        [Newtonsoft.Json.JsonProperty("disableUninstall", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool DisableUninstall { get; set; }
    }
}
