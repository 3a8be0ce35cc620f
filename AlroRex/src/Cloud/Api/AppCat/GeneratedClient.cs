namespace AlroRex.Cloud.Api.AppCat
{
    /// <summary>A software update. This entity is used to define available updates and their details.</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateAutomationDto
    {
        [Newtonsoft.Json.JsonProperty("id", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.Guid Id { get; set; }
    
        [Newtonsoft.Json.JsonProperty("alwaysExcludeAutoPublish", Required = Newtonsoft.Json.Required.Always)]
        public bool AlwaysExcludeAutoPublish { get; set; }
    
        [Newtonsoft.Json.JsonProperty("architecture", Required = Newtonsoft.Json.Required.Always)]
        public RequirementArchitecture Architecture { get; set; }
    
        [Newtonsoft.Json.JsonProperty("capability", Required = Newtonsoft.Json.Required.Always)]
        public BinaryCapability Capability { get; set; }
    
        [Newtonsoft.Json.JsonProperty("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("cmdArguments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdArguments { get; set; }
    
        [Newtonsoft.Json.JsonProperty("cmdDefaultResult", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdDefaultResult { get; set; }
    
        [Newtonsoft.Json.JsonProperty("cmdProgram", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CmdProgram { get; set; }
    
        [Newtonsoft.Json.JsonProperty("cmdRebootByDefault", Required = Newtonsoft.Json.Required.Always)]
        public bool CmdRebootByDefault { get; set; }
    
        [Newtonsoft.Json.JsonProperty("cveId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> CveId { get; set; }
    
        /// <summary>*LEGACY* The list of the kbArticleID strings of all updates that current update depends on</summary>
        [Newtonsoft.Json.JsonProperty("dependencies", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Collections.Generic.ICollection<string> Dependencies { get; set; }
    
        [Newtonsoft.Json.JsonProperty("excludeIntuneUpdates", Required = Newtonsoft.Json.Required.Always)]
        public bool ExcludeIntuneUpdates { get; set; }
    
        [Newtonsoft.Json.JsonProperty("fileModified", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.DateTime FileModified { get; set; }
    
        [Newtonsoft.Json.JsonProperty("isDraft", Required = Newtonsoft.Json.Required.Always)]
        public bool IsDraft { get; set; }
    
        [Newtonsoft.Json.JsonProperty("include", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Include { get; set; }
    
        [Newtonsoft.Json.JsonProperty("includeIntuneUpdates", Required = Newtonsoft.Json.Required.Always)]
        public bool IncludeIntuneUpdates { get; set; }
    
        /// <summary>Defines installation behavior for an update. Inherits the installation context defined via platform configuration if not set</summary>
        [Newtonsoft.Json.JsonProperty("installContext", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallationBehavior? InstallContext { get; set; }
    
        [Newtonsoft.Json.JsonProperty("installerType", Required = Newtonsoft.Json.Required.Always)]
        public InstallerType InstallerType { get; set; }
    
        /// <summary>The MS KB article id as [digit]*</summary>
        [Newtonsoft.Json.JsonProperty("kbArticleId", Required = Newtonsoft.Json.Required.AllowNull)]
        public string KbArticleId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("killProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> KillProcessList { get; set; }
    
        [Newtonsoft.Json.JsonProperty("language", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Language { get; set; }
    
        [Newtonsoft.Json.JsonProperty("lastUpdated", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.DateTime LastUpdated { get; set; }
    
        [Newtonsoft.Json.JsonProperty("loggingSwitch", Required = Newtonsoft.Json.Required.AllowNull)]
        public string LoggingSwitch { get; set; }
    
        [Newtonsoft.Json.JsonProperty("moreInfoUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MoreInfoUrl { get; set; }
    
        [Newtonsoft.Json.JsonProperty("msiCommandLine", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MsiCommandLine { get; set; }
    
        [Newtonsoft.Json.JsonProperty("msrcSeverity", Required = Newtonsoft.Json.Required.Always)]
        public Severity MsrcSeverity { get; set; }
    
        [Newtonsoft.Json.JsonProperty("noScriptRunner", Required = Newtonsoft.Json.Required.Always)]
        public bool NoScriptRunner { get; set; }
    
        /// <summary>The name of the software</summary>
        [Newtonsoft.Json.JsonProperty("originalTitle", Required = Newtonsoft.Json.Required.AllowNull)]
        public string OriginalTitle { get; set; }
    
        [Newtonsoft.Json.JsonProperty("originUri", Required = Newtonsoft.Json.Required.AllowNull)]
        public string OriginUri { get; set; }
    
        [Newtonsoft.Json.JsonProperty("requiresManualDownload", Required = Newtonsoft.Json.Required.AllowNull)]
        public string RequiresManualDownload { get; set; }
    
        [Newtonsoft.Json.JsonProperty("publicationState", Required = Newtonsoft.Json.Required.Always)]
        public PublicationState PublicationState { get; set; }
    
        /// <summary>[rewrite] [altFeature on MS] SCUP catalog 2008 digest to fill the update form</summary>
        [Newtonsoft.Json.JsonProperty("scupDigest", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ScupDigest { get; set; }
    
        /// <summary>[MS feature] Microsoft security bulletin ID as [digit]*</summary>
        [Newtonsoft.Json.JsonProperty("securityBulletinId", Required = Newtonsoft.Json.Required.AllowNull)]
        public string SecurityBulletinId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("hashAlgorithms", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Collections.Generic.IDictionary<string, string> HashAlgorithms { get; set; }
    
        /// <summary>The Secure Hash Algorithm 1 (SHA1) of the binary</summary>
        [Newtonsoft.Json.JsonProperty("shA1Hash", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ShA1Hash { get; set; }
    
        /// <summary>The Secure Hash Algorithm 256 (SHA256) of the binary produced by AD-Hoc hashing. For AppCat primary hash value use hashAlgorithms.SHA256</summary>
        [Newtonsoft.Json.JsonProperty("shA256Hash", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ShA256Hash { get; set; }
    
        [Newtonsoft.Json.JsonProperty("shortcutFileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ShortcutFileName { get; set; }
    
        /// <summary>The size of the update package in the standard international unit of information (1000^2 multiples)</summary>
        [Newtonsoft.Json.JsonProperty("size", Required = Newtonsoft.Json.Required.Always)]
        public double Size { get; set; }
    
        [Newtonsoft.Json.JsonProperty("skipMsiCodeValidation", Required = Newtonsoft.Json.Required.Always)]
        public bool SkipMsiCodeValidation { get; set; }
    
        [Newtonsoft.Json.JsonProperty("skipProcessList", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> SkipProcessList { get; set; }
    
        [Newtonsoft.Json.JsonProperty("skipRegistryKeyValidation", Required = Newtonsoft.Json.Required.Always)]
        public bool SkipRegistryKeyValidation { get; set; }
    
        [Newtonsoft.Json.JsonProperty("sqlSearchExclude", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SqlSearchExclude { get; set; }
    
        [Newtonsoft.Json.JsonProperty("sqlSearchInclude", Required = Newtonsoft.Json.Required.AllowNull)]
        public string SqlSearchInclude { get; set; }
    
        [Newtonsoft.Json.JsonProperty("sqlSearchTarget", Required = Newtonsoft.Json.Required.Always)]
        public SqlSearchTarget SqlSearchTarget { get; set; }
    
        [Newtonsoft.Json.JsonProperty("state", Required = Newtonsoft.Json.Required.Always)]
        public UpdateState State { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFile> UpdateFiles { get; set; }
    
        [Newtonsoft.Json.JsonProperty("supportsLogging", Required = Newtonsoft.Json.Required.Always)]
        public bool SupportsLogging { get; set; }
    
        [Newtonsoft.Json.JsonProperty("supportUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SupportUrl { get; set; }
    
        [Newtonsoft.Json.JsonProperty("uninstallUseMainFile", Required = Newtonsoft.Json.Required.Always)]
        public bool UninstallUseMainFile { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateClassification", Required = Newtonsoft.Json.Required.Always)]
        public UpdateClassification UpdateClassification { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateDescription", Required = Newtonsoft.Json.Required.AllowNull)]
        public string UpdateDescription { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateVersion", Required = Newtonsoft.Json.Required.AllowNull)]
        public string UpdateVersion { get; set; }
    
        [Newtonsoft.Json.JsonProperty("useUninstallString", Required = Newtonsoft.Json.Required.Always)]
        public bool UseUninstallString { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateCVEDto
    {
        [Newtonsoft.Json.JsonProperty("cveId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> CveId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("id", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }
    
        [Newtonsoft.Json.JsonProperty("installContext", Required = Newtonsoft.Json.Required.Always)]
        public InstallationBehavior InstallContext { get; set; }
    
        [Newtonsoft.Json.JsonProperty("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("installerType", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallerType? InstallerType { get; set; }
    
        [Newtonsoft.Json.JsonProperty("moreInfoUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MoreInfoUrl { get; set; }
    
        [Newtonsoft.Json.JsonProperty("title", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Title { get; set; }
    
        [Newtonsoft.Json.JsonProperty("originalTitle", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginalTitle { get; set; }
    
        [Newtonsoft.Json.JsonProperty("originUri", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginUri { get; set; }
    
        [Newtonsoft.Json.JsonProperty("publicationState", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PublicationState? PublicationState { get; set; }
    
        [Newtonsoft.Json.JsonProperty("size", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public double Size { get; set; }
    
        [Newtonsoft.Json.JsonProperty("state", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateState? State { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateClassification", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateClassification? UpdateClassification { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateDescription { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateVersion", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string UpdateVersion { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UpdateDeploymentDto
    {
        /// <summary>Id of an update. Required if the update is about to be created</summary>
        [Newtonsoft.Json.JsonProperty("updateId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid UpdateId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("language", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Language { get; set; }
    
        [Newtonsoft.Json.JsonProperty("architecture", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }
    
        [System.Obsolete]
        [Newtonsoft.Json.JsonProperty("applicableArchitectures", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ApplicableArchitecture> ApplicableArchitectures { get; set; }
    
        [Newtonsoft.Json.JsonProperty("appFeature", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string AppFeature { get; set; }
    
        [Newtonsoft.Json.JsonProperty("installContext", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallationBehavior? InstallContext { get; set; }
    
        [Newtonsoft.Json.JsonProperty("installerType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }
    
        [System.Obsolete]
        [Newtonsoft.Json.JsonProperty("installParameters", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string InstallParameters { get; set; }
    
        /// <summary>[MSU] pkgmgr.exe arguments Eg: /IP /M:"WindowsUpdate.mum" ; or for Nuget packages the feed URL</summary>
        [Newtonsoft.Json.JsonProperty("cmdArguments", Required = Newtonsoft.Json.Required.AllowNull)]
        public string CmdArguments { get; set; }
    
        [Newtonsoft.Json.JsonProperty("msiCommandLine", Required = Newtonsoft.Json.Required.AllowNull)]
        public string MsiCommandLine { get; set; }
    
        [Newtonsoft.Json.JsonProperty("mspCommandLine", Required = Newtonsoft.Json.Required.AllowNull)]
        public string MspCommandLine { get; set; }
    
        /// <summary>[MSU] The actual update file name Eg: Windows10.0-KB5014032-x64.msu; or for Nuget packages the package name</summary>
        [Newtonsoft.Json.JsonProperty("cmdProgram", Required = Newtonsoft.Json.Required.AllowNull)]
        public string CmdProgram { get; set; }
    
        [Newtonsoft.Json.JsonProperty("buildInUpdateStatus", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BuiltInUpdate BuildInUpdateStatus { get; set; }
    
        [Newtonsoft.Json.JsonProperty("capability", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BinaryCapability Capability { get; set; }
    
        [Newtonsoft.Json.JsonProperty("includeIntuneUpdates", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IncludeIntuneUpdates { get; set; }
    
        [Newtonsoft.Json.JsonProperty("excludeIntuneUpdates", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool ExcludeIntuneUpdates { get; set; }
    
        [Newtonsoft.Json.JsonProperty("enforcedUninstallArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string EnforcedUninstallArgument { get; set; }
    
        [Newtonsoft.Json.JsonProperty("silentUninstallArg", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SilentUninstallArg { get; set; }
    
        /// <summary>.EXE must use uninstall string to uninstall. In future consider this property deprecated in favor of 'Uninstallation method' property in the Configuration Manager software specific settings</summary>
        [Newtonsoft.Json.JsonProperty("useUninstallString", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool UseUninstallString { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateVersion", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateVersion { get; set; }
    
        [Newtonsoft.Json.JsonProperty("revisionId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int RevisionId { get; set; }
    
        [Newtonsoft.Json.JsonProperty("loggingSwitch", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string LoggingSwitch { get; set; }
    
        /// <summary>true if the update lacks CDN, vendor provides manual additional download token is required</summary>
        [Newtonsoft.Json.JsonProperty("requiresManualDownload", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool RequiresManualDownload { get; set; }
    
        [Newtonsoft.Json.JsonProperty("isBinaryUploaded", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsBinaryUploaded { get; set; }
    
        [Newtonsoft.Json.JsonProperty("deploymentsCount", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DeploymentsCount { get; set; }
    
        /// <summary>Hash is used as a file identifier by webserver in queries</summary>
        [Newtonsoft.Json.JsonProperty("sha1Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Sha1Hash { get; set; }
    
        [Newtonsoft.Json.JsonProperty("sha256Hash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Sha256Hash { get; set; }
    
        [Newtonsoft.Json.JsonProperty("fileSize", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long FileSize { get; set; }
    
        [Newtonsoft.Json.JsonProperty("updateFileSizeMb", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public double UpdateFileSizeMb { get; set; }
    
        [Newtonsoft.Json.JsonProperty("conflictingProcesses", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ConflictingProcesses { get; set; }
    
        [Newtonsoft.Json.JsonProperty("isDesktopShortcutExists", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsDesktopShortcutExists { get; set; }
    
        [Newtonsoft.Json.JsonProperty("binaryFreeDownloadUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string BinaryFreeDownloadUrl { get; set; }
    
        [Newtonsoft.Json.JsonProperty("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; }
    
        /// <summary>Indicates a custom (line of business) software</summary>
        [Newtonsoft.Json.JsonProperty("isLoB", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool? IsLoB { get; set; }
    
        /// <summary>Array of Id's of Automation or Update or Deployment entities</summary>
        [Newtonsoft.Json.JsonProperty("recommendedDependencies", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<RecommendedDependency> RecommendedDependencies { get; set; }
    
        [Newtonsoft.Json.JsonProperty("returnCodes", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCode> ReturnCodes { get; set; }
    
        /// <summary>This value is made available for clients as MCP_DefaultEnabled XML node. The values accepted are True and False.</summary>
        [Newtonsoft.Json.JsonProperty("mcpDefaultEnabled", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string McpDefaultEnabled { get; set; }
    
        [Newtonsoft.Json.JsonProperty("recommendedPreInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public ScriptDto RecommendedPreInstallScript { get; set; }
    
        [Newtonsoft.Json.JsonProperty("recommendedPostInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public ScriptDto RecommendedPostInstallScript { get; set; }
    
        [Newtonsoft.Json.JsonProperty("requiredPreInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public ScriptDto RequiredPreInstallScript { get; set; }
    
        [Newtonsoft.Json.JsonProperty("requiredPostInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public ScriptDto RequiredPostInstallScript { get; set; }
    
        [Newtonsoft.Json.JsonProperty("customUninstallScriptContent", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomUninstallScriptContent { get; set; }
    
        [Newtonsoft.Json.JsonProperty("psadtVersion", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public PsadtContentVersion PsadtVersion { get; set; }
    
        /// <summary>Main ZIP file name to locate</summary>
        [Newtonsoft.Json.JsonProperty("fileName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string FileName { get; set; }
    
        [Newtonsoft.Json.JsonProperty("customRequirements", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomRequirementsDto CustomRequirements { get; set; }
    
        [Newtonsoft.Json.JsonProperty("isEOL", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsEOL { get; set; }
    }
}
