/*
 * Holds one catalog product's publishing settings: name-matching rules, install and uninstall
 * scripts, user-experience options (RightClickOptions) and extra configuration variants. Matches
 * turns the LIKE-style IncludeRule and ExcludeRule (% and _ wildcards) into anchored,
 * case-insensitive regexes on first use and caches them; the rule setters clear that cache.
 * ShouldBeIgnored filters a product against a requested capability and the Intune flags.
 * ResolveUserExperience merges inherited options from a source RightClickOptions, limited by this
 * product's InstallationBehavior. CopyCustomOptions carries an older product's customizations onto
 * this one. Clone deep-copies the mutable members, and ProductConfiguration is a variant
 * identified by a stable ConfigId.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using ApplicationRequirementArchitecture = PelbeFen.Enums.ApplicationRequirementArchitecture;
using LogonRequirement = PelbeFen.Enums.LogonRequirement;

namespace TordeNia
{
    using Newtonsoft.Json;

    public class Product : Model<Product>
    {
        private List<DisplayInfo> displayInfoCollection;

        /// <summary>
        /// Backing list for DisplayInfoCollection. Clone assigns this field directly so the clone
        /// gets a fresh list before it is filled.
        /// </summary>
        private List<DisplayInfo> _DisplayInfoCollection = new List<DisplayInfo>();
        /// <summary>
        /// Backing list for RegKeyDetection, which has no setter, so outside code changes the
        /// entries in place. Only Clone swaps in a different list.
        /// </summary>
        private List<RegistryDetection> _RegKeyDetection = new List<RegistryDetection>();
        private List<SelfUpdaterAction> _SelfUpdaterActions = new List<SelfUpdaterAction>();
        /// <summary>
        /// Clone copies these pairs into a new dictionary, so adding or removing headers on a clone
        /// leaves the original unchanged.
        /// </summary>
        public Dictionary<string, string> AdditionalDownloadHeaders { get; set; } = new Dictionary<string, string>();

        /// <summary>
        /// Bit flags: UpdateAndInstall (3) is Update (1) and Install (2) together, and Grid (4) is
        /// a separate bit. ShouldBeIgnored requires every bit of the target to be present, so an
        /// UpdateAndInstall product serves Update, Install or both, while a Grid-only product
        /// serves only Grid.
        /// </summary>
        [Flags]
        public enum Capabilities
        {
            Update = 1,
            Install = 2,
            UpdateAndInstall = 3,
            Grid = 4
        }

        public Capabilities Capability { get; set; } = Capabilities.Update;

        /// <summary>
        ///     Installer technology declared by the catalog product. We carry this down from
        ///     the catalog XML and expose it in API and the UI. When set to Unknown, the InstallerType is determined by the file extension of the provided install file.
        /// </summary>
        public InstallerTypeOptions InstallerType { get; set; } = InstallerTypeOptions.Unknown;

        /// <summary>
        /// Set through ManageRecommendedPrescript and ManageRecommendedPostscript, and carried over
        /// by CopyCustomOptions.
        /// </summary>
        public bool IsRecommendedPreScriptAccepted { get; set; } = true;
        public bool IsRecommendedPostScriptAccepted { get; set; } = true;

        public string? KillProcessList { get; set; } = string.Empty;
        public string? LoggingSwitch { get; set; } = string.Empty;

        /// <summary>
        /// Clone keeps null as null and otherwise copies the names into a new list.
        /// </summary>
        public List<string>? PreviousNames { get; set; } = new List<string>();
        public string? RecommendedPreScriptPath { get; set; } = string.Empty;
        public string? RecommendedPreScriptDescription { get; set; } = string.Empty;
        public string? RecommendedPreScriptArgument { get; set; } = string.Empty;
        /// <summary>
        /// ManageRecommendedPrescript stores its abortOnFailure argument here.
        /// </summary>
        public bool RecommendedPreScriptSkipOnBadExit { get; set; } = true;
        public string? RecommendedPostScriptPath { get; set; } = string.Empty;
        public string? RecommendedPostScriptDescription { get; set; } = string.Empty;
        public string? RecommendedPostScriptArgument { get; set; } = string.Empty;

        public string? RequiredPreScriptPath { get; set; } = string.Empty;
        public string? RequiredPreScriptDescription { get; set; } = string.Empty;
        public string? RequiredPreScriptArgument { get; set; } = string.Empty;
        /// <summary>
        /// ManageRequiredPrescript stores its abortOnFailure argument here.
        /// </summary>
        public bool RequiredPreScriptSkipOnBadExit { get; set; } = true;
        public string? RequiredPostScriptPath { get; set; } = string.Empty;
        public string? RequiredPostScriptDescription { get; set; } = string.Empty;
        public string? RequiredPostScriptArgument { get; set; } = string.Empty;

        /// <summary>
        /// ResolveUserExperience and CopyCustomOptions write into this object, and the Resolve
        /// helpers fall back to its current values. Clone gives the copy its own instance.
        /// </summary>
        public RightClickOptions RightClickOptions { get; set; } = new RightClickOptions();

        /// <summary>
        /// Clone clones each configuration, so editing a variant on a clone does not change this
        /// product.
        /// </summary>
        public List<ProductConfiguration> AdditionalConfigurations { get; set; } = new List<ProductConfiguration>();
        public string? ShortcutFileName { get; set; } = string.Empty;
        public string? SilentUninstallArgument { get; set; } = string.Empty;
        public string? EnforcedUninstallArgument { get; set; } = string.Empty;

        public string? SkipProcessList { get; set; } = string.Empty;

        /// <summary>
        ///     SQL search rules
        /// </summary>
        
        public string? SqlSearchExclude { get; set; } = string.Empty;

        public string? SqlSearchInclude { get; set; } = string.Empty;

        public ScriptRunnerEnums.SQLSearchTargets SqlSearchTarget { get; set; } = ScriptRunnerEnums.SQLSearchTargets.TargetDefault;

        /// <summary>
        /// Defaults to %, which in the rule syntax used by Matches stands for any run of
        /// characters.
        /// </summary>
        public string? SqlSearchVersionInclude { get; set; } = "%";

        public string? RegexAppToSearch { get; set; } = string.Empty;

        /// <summary>
        /// Clone copies each entry through ReturnCodeEntry.Clone. A null list stays null on the
        /// clone.
        /// </summary>
        public List<ReturnCodeEntry> ReturnCodes { get; set; } = new List<ReturnCodeEntry>();

        /// <summary>
        /// The install contexts this product allows. ResolveInstallationBehavior,
        /// ResolveLogonRequirement and ResolveUserInteraction compare incoming settings against it.
        /// </summary>
        public ScriptRunnerEnums.InstallationBehavior InstallationBehavior { get; set; } = ScriptRunnerEnums.InstallationBehavior.System;

        public string VendorName { get; set; } = string.Empty;

        public string Language { get; set; } = string.Empty;

        public List<Guid> DependencyIds { get; set; } = new List<Guid>();

        /// <summary>
        /// Leaves both rules null and DisplayInfoCollection empty. Matches then accepts every
        /// input.
        /// </summary>
        public Product()
        {
        }

        /// <summary>
        /// The rules go through their property setters, which clear any cached regex. Exactly one
        /// "en" DisplayInfo is added, so CopyCustomOptions has that language to merge into.
        /// </summary>
        public Product(string name, string includeRule, string excludeRule) : this()
        {
            Name = name;
            IncludeRule = includeRule;
            ExcludeRule = excludeRule;
            DisplayInfoCollection.Add(new DisplayInfo("en")); 
        }

        /// <summary>
        /// Runs the name and rule constructor first, then sets the two ids.
        /// </summary>
        public Product(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule)
            : this(name, includeRule, excludeRule)
        {
            ProductId = productId;
            VendorId = vendorId;           
        }

        /// <summary>
        /// Compiled form of IncludeRule. It is null until Matches first runs, after any rule
        /// change, and whenever IncludeRule is null or empty.
        /// </summary>
        public Regex? IncludeRegex { get; private set; }

        public Regex? ExcludeRegex { get; private set; }

        public bool ArmProduct { get; set; }

        public bool AlwaysExcludeAutoPublish { get; set; }

        /// <summary>
        /// May be null. IsArmOnlyCatalogProduct treats null as no architectures, and
        /// CopyCustomOptions overwrites it only when the source has a value.
        /// </summary>
        public ApplicableArchitectures? ApplicableArchitectures { get; set; }

        public bool Coexists { get; set; }

        /// <summary>
        /// XmlIgnore keeps this flag out of XmlSerializer output.
        /// </summary>
        [XmlIgnore]
        public bool IsExpired { get; set; }

        /// <summary>
        /// for UI/API, reflects current catalog state
        /// </summary>
        [XmlIgnore]
        public bool InPublicCatalog { get; set; }

        /// <summary>
        /// for UI/API
        /// </summary>
        [XmlIgnore]
        public bool HasMissingCloudContent { get; set; }

        /// <summary>
        /// Replacing the list through this setter also changes what Clone and CopyCustomOptions
        /// iterate.
        /// </summary>
        public List<DisplayInfo> DisplayInfoCollection
        {
            get { return _DisplayInfoCollection; }
            set { _DisplayInfoCollection = value; }
        }

        public bool McpDefaultEnabled { get; set; }

        public bool Enabled { get; set; }

        public bool ExcludeIntuneUpdates { get; set; }

        private string? _ExcludeRule;

        /// <summary>
        /// Setting either rule clears both cached regexes, so the next Matches call rebuilds them
        /// from the current pair.
        /// </summary>
        public string? ExcludeRule
        {
            get { return _ExcludeRule; }
            set { _ExcludeRule = value; IncludeRegex = null; ExcludeRegex = null; }
        }

        public Guid? ProductId { get; set; }

        public Guid? CatalogProductId { get; set; }

        private string? _IncludeRule;

        /// <summary>
        /// Clears both cached regexes, just like ExcludeRule.
        /// </summary>
        public string? IncludeRule
        {
            get { return _IncludeRule; }
            set { _IncludeRule = value; IncludeRegex = null; ExcludeRegex = null; }
        }

        public bool IncludeIntuneUpdates { get; set; }

        /// <summary>
        /// Some updates can not be overwritten/uninstalled before applying the update
        /// In this case we need to set this value to false to avoid trying to remove the
        /// update before patching from Configuration Manager.
        /// </summary>
        public bool CanBeUninstalled { get; set; }

        public string Name { get; set; }

        public int RandomByteCount { get; set; }

        /// <summary>
        ///     This is the reg key detection for installed application
        /// </summary>
        public List<RegistryDetection> RegKeyDetection
        {
            // Getter only. Callers add or remove detections in the returned list.
            get { return _RegKeyDetection; }
        }

        public bool RequiresManualDownload { get; set; }

        public bool RunAs32On64 { get; set; }

        /// <summary>
        /// This is not really a object you can edit and push to the cloud. 
        /// However, it is stored here so its easily available in the product editor.
        /// </summary>
        [JsonConverter(typeof(SelfUpdaterActionJsonConverter))]
        public List<SelfUpdaterAction> SelfUpdaterActions
        {
            // SupportDisableSelfUpdate reports true only when this list has at least one action.
            get { return _SelfUpdaterActions; }
            set { _SelfUpdaterActions = value; }
        }

        public bool SkipRegistryKeyValidation { get; set; }

        public bool SkipMsiCodeValidation { get; set; }

        public bool SupportsLogging { get; set; }

        public int? SystemComponent { get; set; }

        public bool UninstallUseMainFile { get; set; }

        public bool UseUninstallString { get; set; }

        public Guid? VendorId { get; set; }

        /// <summary>
        /// A case-insensitive substring test. For example, "Tool Latest" and "latest build" both
        /// give true, "Tool 2.0" gives false, and a null Name gives false.
        /// </summary>
        public bool IsLatestProduct
        {
            get { return Name != null && Name.IndexOf("Latest", StringComparison.OrdinalIgnoreCase) >= 0; }
        }

        [Newtonsoft.Json.JsonIgnore]
        public bool IsArmOnlyCatalogProduct
        {
            get
            {
                // A null ApplicableArchitectures counts as None, which makes the result false.
                var a = ApplicableArchitectures?.DefinedApplicableArchitectures ?? ApplicationRequirementArchitecture.None;

                // ARM64 alone gives true, but ARM64 with x64 or x86 gives false. IsArmOnly also
                // becomes true whenever ArmProduct is set.
                return a.HasFlag(ApplicationRequirementArchitecture.ARM64) &&
                       !a.HasFlag(ApplicationRequirementArchitecture.x86) &&
                       !a.HasFlag(ApplicationRequirementArchitecture.x64);
            }
        }

        /// <summary>
        ///     Effective "ARM-only" flag used for publishing and semver logic.
        ///     Set by the catalog ARM flag (Product.ArmProduct) or by applicable
        ///     architectures that include Arm64 but neither x86 nor x64.
        /// </summary>
        [JsonIgnore]
        public bool IsArmOnly => ArmProduct || IsArmOnlyCatalogProduct;

        /// <summary>
        /// Builds only a regex that is missing and whose rule is non-empty. The pattern is wrapped
        /// in ^ and $ so it must match the whole input. For example, IncludeRule "Foo%" becomes
        /// ^Foo.*$, which matches "foo 1.2" but not "My Foo".
        /// </summary>
        private void CompileRegex()
        {
            if (!string.IsNullOrEmpty(IncludeRule) && IncludeRegex == null)
            {
                // RegexOptions.Compiled makes construction slower, which the cache offsets: the
                // regex is rebuilt only after a rule setter clears it.
                IncludeRegex = new Regex("^" + GetRegExpPattern(IncludeRule) + "$", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            }
            if (!string.IsNullOrEmpty(ExcludeRule) && ExcludeRegex == null)
            {
                ExcludeRegex = new Regex("^" + GetRegExpPattern(ExcludeRule) + "$", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            }
        }

        /// <summary>
        /// Escaping comes first and wildcard translation second. In the other order the .* and .
        /// produced from % and _ would be escaped into literals. For example, "App_1.0%" becomes
        /// App_1\.0% and then App.1\.0.*
        /// </summary>
        private static string GetRegExpPattern(string pattern)
        {
            return EscapeCharacters(pattern).Replace("%", ".*").Replace("_", ".");
        }

        private static string EscapeCharacters(string pattern)
        {
            // Each listed metacharacter gets a backslash in front. % and _ are not listed, so they
            // remain for GetRegExpPattern to translate, and literal dots become \. before _ is
            // turned into a dot.
            string[] charactersToEscape = { @"^", @"$", @"(", @")", @"<", @">", @"[", @"{", @"|", @"*", @"?", @"." , @"+"};
            foreach (string chr in charactersToEscape)
            {
                pattern = pattern.Replace(chr, @"\" + chr);
            }
            return pattern;        
        }

        /// <summary>
        /// If IncludeRegex is null, the regexes are compiled on demand. An input must match the
        /// include rule when one exists and must not match the exclude rule when one exists. With
        /// include "Foo%" and exclude "%Beta%", "Foo 2" gives true and "Foo 2 Beta" gives false.
        /// With both rules empty every input gives true.
        /// </summary>
        public bool Matches(string input)
        {
            if (IncludeRegex == null)
            {
                CompileRegex();
            }
            if (IncludeRegex != null && !IncludeRegex.IsMatch(input))
            {
                return false;
            }
            if (ExcludeRegex != null && ExcludeRegex.IsMatch(input))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// MemberwiseClone copies every field by reference, so each mutable collection and options
        /// object is replaced below. The cached regexes stay shared, and a rule setter on the clone
        /// clears only the clone's cache.
        /// </summary>
        public override Product Clone()
        {
            Product clone = (Product)MemberwiseClone();

            // Deep-copy collections and options so the clone does not share them with this product.
            clone._DisplayInfoCollection = new List<DisplayInfo>();
            // Once the field is replaced, the DisplayInfoCollection getter on the clone returns
            // the new list, so these adds do not touch the original.
            foreach (DisplayInfo info in DisplayInfoCollection)
            {
                clone.DisplayInfoCollection.Add(info.Clone());
            }

            clone._RegKeyDetection = new List<RegistryDetection>();
            foreach (RegistryDetection rk in RegKeyDetection)
            {
                clone.RegKeyDetection.Add(rk.Clone());
            }

            clone._SelfUpdaterActions = new List<SelfUpdaterAction>();
            foreach (SelfUpdaterAction action in SelfUpdaterActions)
            {
                clone.SelfUpdaterActions.Add(action.Clone());
            }

            clone.RightClickOptions = RightClickOptions.Clone();
            clone.AdditionalConfigurations = AdditionalConfigurations
                .Select(config => config.Clone())
                .ToList();
            clone.AdditionalDownloadHeaders = new Dictionary<string, string>(AdditionalDownloadHeaders);
            // The ?. keeps a null ReturnCodes as null instead of throwing.
            clone.ReturnCodes = ReturnCodes?.Select(rc => rc.Clone()).ToList();
            clone.DependencyIds = DependencyIds == null ? null : new List<Guid>(DependencyIds);
            clone.PreviousNames = PreviousNames == null ? null : new List<string>(PreviousNames);

            return clone;
        }

        /// <summary>
        /// Returns true when the product should be skipped. The checks run in order: the Intune
        /// exclusion, then the MSP limit, then the Intune inclusion, then the capability bits. With
        /// Capability Update and target UpdateAndInstall, 1 &amp; 3 = 1, which is not 3, so the
        /// product is ignored. A product with Capability Install, IncludeIntuneUpdates set and
        /// acceptIntuneInstallOnly true is kept for target Update.
        /// </summary>
        public bool ShouldBeIgnored(Capabilities targetCapability, bool acceptIntuneInstallOnly)
        {
            if (acceptIntuneInstallOnly)
            {
                if (ExcludeIntuneUpdates)
                {
                    // ExcludeIntuneUpdates counts only when the caller asks for Intune
                    // install-only products, and it wins over every later check.
                    return true;
                }
            }

            /*
               MSP installers only apply to updates
            */
            if (InstallerType == InstallerTypeOptions.MSP && targetCapability != Capabilities.Update)
            {
                // Any target other than exactly Update is rejected here, UpdateAndInstall
                // included. This check comes before the IncludeIntuneUpdates override, so that
                // flag cannot bring an MSP product back.
                return true;
            }

            /*
              Is client requesting relevant products?
            */

            if (acceptIntuneInstallOnly)
            {
                if (IncludeIntuneUpdates)
                {
                    // Keeps the product whatever its Capability bits are, but only on the Intune
                    // install-only path.
                    return false;
                }
            }

            /*
                Is this product meant for the requested capability?
            */
            if ((Capability & targetCapability) == targetCapability)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// A catalog value of User or System wins over the request. Any other value, such as Any,
        /// lets the request through. For example, catalog System and requested User give System.
        /// </summary>
        public static ScriptRunnerEnums.InstallationBehavior ClampInstallationBehavior(
            ScriptRunnerEnums.InstallationBehavior catalogCapability,
            ScriptRunnerEnums.InstallationBehavior requested)
        {
            switch (catalogCapability)
            {
                case ScriptRunnerEnums.InstallationBehavior.User:
                    return ScriptRunnerEnums.InstallationBehavior.User;
                case ScriptRunnerEnums.InstallationBehavior.System:
                    return ScriptRunnerEnums.InstallationBehavior.System;
                default:
                    return requested;
            }
        }

        /// <summary>
        /// Keeps the source setting only when this product's InstallationBehavior allows it.
        /// Otherwise the product's current RightClickOptions value is kept. Source Any is honored
        /// only when the product is Any as well.
        /// </summary>
        private ScriptRunnerEnums.InstallationBehavior ResolveInstallationBehavior(ScriptRunnerEnums.InstallationBehavior sourceSetting)
        {
            // Example: with product System and source User, the method returns the current
            // RightClickOptions.AppInstallBehavior. Source Any, or any value other than User and
            // System, takes the default branch.
            switch (sourceSetting)
            {
                case ScriptRunnerEnums.InstallationBehavior.User:
                    if (InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User || InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
                    {
                        return ScriptRunnerEnums.InstallationBehavior.User;
                    }

                    return RightClickOptions.AppInstallBehavior;
                case ScriptRunnerEnums.InstallationBehavior.System:
                    if (InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.System || InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
                    {
                        return ScriptRunnerEnums.InstallationBehavior.System;
                    }

                    return RightClickOptions.AppInstallBehavior;
                default:
                    if (InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
                    {
                        return ScriptRunnerEnums.InstallationBehavior.Any;
                    }

                    return RightClickOptions.AppInstallBehavior;
            }
        }

        /// <summary>
        /// Only OnlyLoggedOn is checked. It is kept when the source behaviour is User and the
        /// product allows User (User or Any), and when the source behaviour is not User. It falls
        /// back to the current ConfigMgrAppLogonRequirement when the source behaviour is User but
        /// the product is System. Every other requirement passes through unchanged.
        /// </summary>
        private LogonRequirement ResolveLogonRequirement(LogonRequirement sourceLogonRequirement, ScriptRunnerEnums.InstallationBehavior sourceInstallBehavior)
        {
            if (sourceLogonRequirement == LogonRequirement.OnlyLoggedOn)
            {
                if (InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User || InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
                {
                    if (sourceInstallBehavior == ScriptRunnerEnums.InstallationBehavior.User)
                    {
                        return sourceLogonRequirement;
                    }
                }
                if (sourceInstallBehavior == ScriptRunnerEnums.InstallationBehavior.User)
                {
                    return RightClickOptions.ConfigMgrAppLogonRequirement;
                }
                return sourceLogonRequirement;
            }
            return sourceLogonRequirement;
        }

        /// <summary>
        /// Cases: a source value of true with source behaviour User keeps true when the product
        /// allows User, and otherwise keeps the current setting. True with any other source
        /// behaviour keeps the current setting unless the product is User, where it returns false.
        /// A source value of false becomes true for a User product and stays false otherwise.
        /// </summary>
        private bool ResolveUserInteraction(bool sourceUserInteraction, ScriptRunnerEnums.InstallationBehavior sourceInstallBehavior)
        {
            if (sourceUserInteraction)
            {
                if (sourceInstallBehavior == ScriptRunnerEnums.InstallationBehavior.User)
                {
                    if (InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User || InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
                    {
                        return sourceUserInteraction;
                    }

                    return RightClickOptions.ConfigMgrAllowUserInteraction;
                }
                else
                {
                    if (InstallationBehavior != ScriptRunnerEnums.InstallationBehavior.User)
                    {
                        return RightClickOptions.ConfigMgrAllowUserInteraction;
                    }
                }
            }
            else
            {
                if (InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User)
                {
                    return true;
                }
                return sourceUserInteraction;
            }

            return false;
        }

        /// <summary>
        /// Each Inherit flag gates one setting. Three of them go through the Resolve helpers and
        /// the rest are copied verbatim. The logon and interaction helpers receive the source's
        /// AppInstallBehavior, not the value just resolved into RightClickOptions. The fallbacks
        /// read this product's current RightClickOptions, so those should hold the intended
        /// defaults before this is called.
        /// </summary>
        public void ResolveUserExperience(RightClickOptions sourceOptions)
        {
            if (sourceOptions.InheritInstallationBehavior)
            {
                RightClickOptions.AppInstallBehavior = ResolveInstallationBehavior(sourceOptions.AppInstallBehavior);
            }
            if (sourceOptions.InheritLogonRequirement)
            {
                RightClickOptions.ConfigMgrAppLogonRequirement = ResolveLogonRequirement(sourceOptions.ConfigMgrAppLogonRequirement, sourceOptions.AppInstallBehavior);
            }
            if (sourceOptions.InheritProgramVisibility)
            {
                RightClickOptions.ConfigMgrAppProgramVisibility = sourceOptions.ConfigMgrAppProgramVisibility;
            }
            if (sourceOptions.InheritUserInteraction)
            {
                RightClickOptions.ConfigMgrAllowUserInteraction = ResolveUserInteraction(sourceOptions.ConfigMgrAllowUserInteraction, sourceOptions.AppInstallBehavior);
            }
            if (sourceOptions.InheritRestartBehavior)
            {
                RightClickOptions.ConfigMgrAppRestartBehavior = sourceOptions.ConfigMgrAppRestartBehavior;
            }
            if (sourceOptions.InheritEstimatedRuntime)
            {
                RightClickOptions.EstimatedRuntime = sourceOptions.EstimatedRuntime;
            }
            if (sourceOptions.InheritMaxRuntime)
            {
                RightClickOptions.MaxRuntime = sourceOptions.MaxRuntime;
            }
        }


        /// <summary>
        ///     Copies previously customized settings from the source product
        /// </summary>
        public void CopyCustomOptions(Product source)
        {
            /*
               Catch all for read only and custom settings we don't care about
            */
            try
            {
                // Statements run in order inside a catch-all, so if one throws, the earlier
                // assignments stay and the rest are skipped without any signal. The
                // blocking-process policy is copied only from a resolved snapshot, and it marks
                // this product resolved too.
                if (source.RightClickOptions.IsResolvedSnapshot)
                {
                    RightClickOptions.BlockingProcessManagementPolicy = source.RightClickOptions.BlockingProcessManagementPolicy.Clone();
                    RightClickOptions.IsResolvedSnapshot = true;
                }
                RightClickOptions.CustomizedKillProcessList = source.RightClickOptions.CustomizedKillProcessList;
                RightClickOptions.CustomizedSkipProcessList = source.RightClickOptions.CustomizedSkipProcessList;
                RightClickOptions.PreCommand = source.RightClickOptions.PreCommand;
                RightClickOptions.PreCommandArgument = source.RightClickOptions.PreCommandArgument;
                RightClickOptions.AbortOnPreScriptFail = source.RightClickOptions.AbortOnPreScriptFail;
                RightClickOptions.PostCommand = source.RightClickOptions.PostCommand;
                RightClickOptions.PostCommandArgument = source.RightClickOptions.PostCommandArgument;
                RightClickOptions.PreCommandUninstall = source.RightClickOptions.PreCommandUninstall;
                RightClickOptions.PreCommandArgumentUninstall = source.RightClickOptions.PreCommandArgumentUninstall;
                RightClickOptions.AbortOnPreScriptFailUninstall = source.RightClickOptions.AbortOnPreScriptFailUninstall;
                RightClickOptions.PostCommandUninstall = source.RightClickOptions.PostCommandUninstall;
                RightClickOptions.PostCommandArgumentUninstall = source.RightClickOptions.PostCommandArgumentUninstall;
                RightClickOptions.RunPreScriptBeforeSkipOrKill = source.RightClickOptions.RunPreScriptBeforeSkipOrKill;
                RightClickOptions.RunPreScriptBeforeSkipOrKillUninstall = source.RightClickOptions.RunPreScriptBeforeSkipOrKillUninstall;
                RightClickOptions.IsDeleteShortCutEnabled = source.RightClickOptions.IsDeleteShortCutEnabled;
                RightClickOptions.DisableSelfUpdaterOverride = source.RightClickOptions.DisableSelfUpdaterOverride;
                RightClickOptions.IsFeatured = source.RightClickOptions.IsFeatured;
                RightClickOptions.CustomName = source.RightClickOptions.CustomName;
                RightClickOptions.IntuneNamingConvention = source.RightClickOptions.IntuneNamingConvention;
                // The logging options are cloned, not shared, so later edits on either product
                // stay separate.
                RightClickOptions.LoggingOptions = source.RightClickOptions.LoggingOptions.Clone();
                LoggingSwitch = source.LoggingSwitch;
                RightClickOptions.AdditionalArg = source.RightClickOptions.AdditionalArg;
                RecommendedPreScriptPath = source.RecommendedPreScriptPath;
                RecommendedPreScriptDescription = source.RecommendedPreScriptDescription;
                RecommendedPreScriptArgument = source.RecommendedPreScriptArgument;
                RecommendedPreScriptSkipOnBadExit = source.RecommendedPreScriptSkipOnBadExit;
                IsRecommendedPreScriptAccepted = source.IsRecommendedPreScriptAccepted;
                RecommendedPostScriptPath = source.RecommendedPostScriptPath;
                RecommendedPostScriptDescription = source.RecommendedPostScriptDescription;
                RecommendedPostScriptArgument = source.RecommendedPostScriptArgument;
                IsRecommendedPostScriptAccepted = source.IsRecommendedPostScriptAccepted;
                RequiredPreScriptPath = source.RequiredPreScriptPath;
                RequiredPreScriptDescription = source.RequiredPreScriptDescription;
                RequiredPreScriptArgument = source.RequiredPreScriptArgument;
                RequiredPreScriptSkipOnBadExit = source.RequiredPreScriptSkipOnBadExit;
                RequiredPostScriptPath = source.RequiredPostScriptPath;
                RequiredPostScriptDescription = source.RequiredPostScriptDescription;
                RequiredPostScriptArgument = source.RequiredPostScriptArgument;
                RightClickOptions.TransformFile = source.RightClickOptions.TransformFile;
                RightClickOptions.CabTransformFile = source.RightClickOptions.CabTransformFile;

                // Clear followed by AddRange keeps this product's list objects while taking the
                // source's entries. ReturnCodes below also clones each entry.
                RightClickOptions.AdditionalFiles.Clear();
                RightClickOptions.AdditionalFiles.AddRange(source.RightClickOptions.AdditionalFiles);
                RightClickOptions.AdditionalFolders.Clear();
                RightClickOptions.AdditionalFolders.AddRange(source.RightClickOptions.AdditionalFolders);
                RightClickOptions.ExcludedFromAutoEnroll = source.RightClickOptions.ExcludedFromAutoEnroll;
                RightClickOptions.IntuneCategoryIDs.Clear();
                RightClickOptions.IntuneCategoryIDs.AddRange(source.RightClickOptions.IntuneCategoryIDs);
                RightClickOptions.IntuneAppRoleScopeTagIds.Clear();
                RightClickOptions.IntuneAppRoleScopeTagIds.AddRange(source.RightClickOptions.IntuneAppRoleScopeTagIds);
                // Because of ?., a null override on the source also clears this product's
                // override.
                RightClickOptions.PublishingOptionsOverride = source.RightClickOptions.PublishingOptionsOverride?.Clone();
                RightClickOptions.DistributionOverride = source.RightClickOptions.DistributionOverride?.Clone();
                RightClickOptions.ReturnCodes.Clear();
                RightClickOptions.ReturnCodes.AddRange(source.RightClickOptions.ReturnCodes.Select(rc => rc.Clone()));

                // A null source value leaves this product's architectures as they were.
                if (source.ApplicableArchitectures != null)
                {
                    ApplicableArchitectures = source.ApplicableArchitectures.Clone();
                }

                // Entries are paired by language, ignoring case. Languages that exist only in the
                // source are not added, and only the custom description and icon are copied.
                foreach (DisplayInfo sourceDisplayInfo in source.DisplayInfoCollection)
                {
                    DisplayInfo destination = DisplayInfoCollection.FirstOrDefault(d => string.Equals(d.Language, sourceDisplayInfo.Language, StringComparison.OrdinalIgnoreCase));
                    if (destination != null)
                    {
                        destination.CustomLocalizedDescription = sourceDisplayInfo.CustomLocalizedDescription;
                        destination.CustomLocalizedIcon = sourceDisplayInfo.CustomLocalizedIcon;
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// The ref parameters are only read. abortOnFailure is stored in
        /// RecommendedPreScriptSkipOnBadExit.
        /// </summary>
        public void ManageRecommendedPrescript(ref bool isEnabled, ref bool abortOnFailure)
        {
            IsRecommendedPreScriptAccepted = isEnabled;
            RecommendedPreScriptSkipOnBadExit = abortOnFailure;
        }

        public void ManageRecommendedPostscript(ref bool isEnabled)
        {
            IsRecommendedPostScriptAccepted = isEnabled;
        }

        public void ManageRequiredPrescript(ref bool abortOnFailure)
        {
            RequiredPreScriptSkipOnBadExit = abortOnFailure;
        }
        public bool SupportDeleteDesktopShortcut()
        {
            // Deleting the desktop shortcut needs a known shortcut file name.
            return !string.IsNullOrEmpty(ShortcutFileName);
        }

        public bool SupportDisableSelfUpdate()
        {
            return SelfUpdaterActions.Count > 0;
        }

        /// <summary>
        /// MsiCustom has no Description attribute, unlike the other values.
        /// </summary>
        public enum InstallerTypeOptions
        {
            [Description("EXE installer")] 
            EXE,
            [Description("MSI installer")] 
            MSI,
            [Description("MSP installer")] 
            MSP,
            [Description("Unknown installer")] 
            Unknown,
            MsiCustom
        }

        /// <summary>
        /// Falls back to the base implementation when Name is blank. Otherwise, for example, Name
        /// "Tool" with VendorName "Example Vendor" gives "Tool from Example Vendor", and a blank
        /// VendorName gives just "Tool".
        /// </summary>
        public override string ToString()
        {
            if (string.IsNullOrWhiteSpace(Name))
                return base.ToString();

            return Name + (!string.IsNullOrWhiteSpace(VendorName) ? " from " + VendorName : string.Empty);
        }
    }

    /// <summary>
    /// A named variant of a product with its own enabled flag, user-experience options and
    /// per-language display overrides. Product.Clone clones each one.
    /// </summary>
    public class ProductConfiguration : Model<ProductConfiguration>
    {
        /*
            Stable identity for this configuration. Rename a configuration by editing its Name, not its ConfigId.
            New configurations get a fresh ConfigId.
         */
        public Guid ConfigId { get; set; } = Guid.NewGuid();

        public string Name { get; set; } = string.Empty;
        public bool Enabled { get; set; } = true;
        public RightClickOptions RightClickOptions { get; set; } = new RightClickOptions();

        // Per-language display overrides (localized icon and/or name/description) for this configuration.
        public List<DisplayInfo> DisplayInfoCollection { get; set; } = new List<DisplayInfo>();

        /// <summary>
        /// The property initializer gives each instance created here, including through the
        /// name-only constructor, a new random ConfigId.
        /// </summary>
        public ProductConfiguration()
        {
        }

        public ProductConfiguration(string name) : this()
        {
            Name = name;
        }

        /// <summary>
        ///     Configuration with an explicit ConfigId, for variants whose publishing identity must be preserved.
        ///     Validates that configId is non-empty - Guid.Empty is reserved as the "no configuration" sentinel.
        /// </summary>
        public ProductConfiguration(Guid configId, string name) : this(name)
        {
            // Rejected before assignment, so an invalid call throws and never creates a variant
            // with the empty id.
            if (configId == Guid.Empty)
            {
                throw new ArgumentException("A configuration's ConfigId cannot be Guid.Empty - it is the publishing identity for this variant.", nameof(configId));
            }

            ConfigId = configId;
        }

        /// <summary>
        /// MemberwiseClone keeps the same ConfigId, so the clone keeps the same publishing
        /// identity. The options and display entries are cloned, and a null display list becomes an
        /// empty one.
        /// </summary>
        public override ProductConfiguration Clone()
        {
            ProductConfiguration clone = (ProductConfiguration)MemberwiseClone();
            clone.RightClickOptions = RightClickOptions.Clone();
            clone.DisplayInfoCollection = DisplayInfoCollection?.Select(d => d.Clone()).ToList() ?? new List<DisplayInfo>();
            return clone;
        }
    }
}
