/*
 * Models one product's search rules and publish settings as a mutable object and converts it
 * between Product/ProductConfiguration data, XML and title matching. Patterns come from one of
 * four places: the Product constructor; the FromSCCMProduct and FromIntuneProduct factories, which
 * read options from the configuration's RightClickOptions when present and from the product's
 * otherwise; XML, through InitializePatternFromXml and its static Get* helpers; or Clone.
 * WriteXmlFormattedPattern and the Write* helpers save the pattern, and their productType argument
 * decides which product-specific element groups are emitted. The reader and the writer share
 * element names and a default-omission rule, so a value left out of the XML reads back as the
 * property default. IsMatch turns the SQL LIKE-style Include and Exclude rules into anchored,
 * case-insensitive regular expressions, and GetCustomUpdateReasons lists the settings that make a
 * pattern differ from a plain vendor update.
 */
using evlaDex.Shared.Enums;
using TelleNo.Helpers;
using PelbeFen;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using evlaDex.Shared;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace TordeNia
{
    /// <summary>
    /// Describes how a product is found and which settings are used when it is published, readable from and writable to XML
    /// </summary>
    public class SearchPattern : Model<SearchPattern>
    {
        #region Private Fields

        /// <summary>
        /// Backing field for Include. Only the Include setter writes it, and that setter ignores
        /// null and empty input. So it starts as an empty string, cannot become null, and cannot be
        /// emptied again once it is set.
        /// </summary>
        private string _include = string.Empty;
        /// <summary>
        /// Backing field for IntuneNamingConvention. Its setter turns null into an empty string
        /// before storing it, so the getter returns a string in every case. Comparing against this
        /// field is how the setter detects a real change.
        /// </summary>
        private string _intuneNamingConvention = string.Empty;
        /// <summary>
        /// Backing field for Exclude, kept under the same rule as _include: it starts empty, and
        /// only a non-empty assignment through the Exclude setter replaces it.
        /// </summary>
        private string _exclude = string.Empty;

        #endregion Private Fields

        #region Public Constructors
        /// <summary>
        /// The single English DisplayInfo is needed because the XML reader overwrites index 0. The
        /// factory methods clear it before copying the product's entries.
        /// </summary>
        public SearchPattern()
        {
            var languageCode = "en";
            DisplayInfoCollection.Add(new DisplayInfo(languageCode));
        }

        /// <summary>
        /// Used by both factories. It chains to the parameterless constructor, so the list holds
        /// the default English DisplayInfo, and it sets only the two ids. Every other property
        /// keeps its initializer value until the factory assigns it. VendorId can be set here
        /// because its setter is internal.
        /// </summary>
        public SearchPattern(Guid? productId, Guid? vendorId) : this()
        {
            ProductId = productId;
            VendorId = vendorId;
        }

        /// <summary>
        /// Loads the first element of the file as a pattern. Read and parse errors from
        /// XDocument.Load are passed to the caller.
        /// </summary>
        public SearchPattern(string filename)
        {
            var languageCode = "en";
            DisplayInfoCollection.Add(new DisplayInfo(languageCode));
            var doc = XDocument.Load(filename);
            // Only the first top-level node is used. If it is not an element, for example a
            // comment or processing instruction, the cast yields null and attribute access below
            // throws.
            var patternNode = doc.Nodes().ElementAtOrDefault(0) as XElement;
            InitializePatternFromXml(patternNode);
        }

        /// <summary>
        /// Same setup as the file constructor, for an element the caller has already parsed, such
        /// as a node taken from a larger document. A null element makes InitializePatternFromXml
        /// throw on its first attribute read. GetRegistryDetections and GetSelfUpdaterActions write
        /// normalised values back into this element.
        /// </summary>
        public SearchPattern(XElement patternNode)
        {
            var languageCode = "en";
            DisplayInfoCollection.Add(new DisplayInfo(languageCode));
            InitializePatternFromXml(patternNode);
        }

        /// <summary>
        /// Copies a product, with an optional configuration, into a pattern. Configuration options
        /// take precedence over the product's own options whenever a configuration is given.
        /// </summary>
        public SearchPattern(Product product, ProductConfiguration configuration = null)
        {
            // When a configuration is passed but its RightClickOptions is null, the ?? falls back
            // to the product's options. Every options-based assignment below reads this one
            // object, so a configuration replaces the product's options as a whole rather than
            // field by field.
            var options = configuration?.RightClickOptions ?? product.RightClickOptions;
            ConfigId = configuration?.ConfigId;
            // With no configuration the pattern counts as enabled. The XML reader and writer in
            // this class do not handle ConfigurationEnabled, so a pattern loaded from XML keeps
            // the initializer value true.
            ConfigurationEnabled = configuration?.Enabled ?? true;
            // Unlike the factories, this constructor copies the logging options without checking
            // the product's SupportsLogging. The folders and flags come from options, while
            // LoggingSwitch on the next line comes from the product itself.
            ConfigureLogging(options.LoggingOptions);
            LoggingSwitch = product.LoggingSwitch;
            Vendor = product.VendorName;
            VendorId = product.VendorId;
            Product = product.Name;
            ProductId = product.ProductId;
            CatalogProductId = product.CatalogProductId;
            Exclude = product.ExcludeRule;
            Include = product.IncludeRule;
            ApplicableArchitectures = product.ApplicableArchitectures;
            KillProcessList = product.KillProcessList;
            SkipProcessList = product.SkipProcessList;
            CustomizedKillProcessList = options.CustomizedKillProcessList;
            CustomizedSkipProcessList = options.CustomizedSkipProcessList;

            // Script
            IsRecommendedPreScriptAccepted = product.IsRecommendedPreScriptAccepted;
            IsRecommendedPostScriptAccepted = product.IsRecommendedPostScriptAccepted;
            RecommendedPreScriptPath = product.RecommendedPreScriptPath;
            RecommendedPreScriptArgument = product.RecommendedPreScriptArgument;
            RecommendedPreScriptSkipOnBadExit = product.RecommendedPreScriptSkipOnBadExit;
            RecommendedPostScriptPath = product.RecommendedPostScriptPath;
            RecommendedPostScriptArgument = product.RecommendedPostScriptArgument;
            RequiredPreScriptPath = product.RequiredPreScriptPath;
            RequiredPreScriptArgument = product.RequiredPreScriptArgument;
            RequiredPreScriptSkipOnBadExit = product.RequiredPreScriptSkipOnBadExit;
            RequiredPostScriptPath = product.RequiredPostScriptPath;
            RequiredPostScriptArgument = product.RequiredPostScriptArgument;
            SqlSearchInclude = product.SqlSearchInclude;
            SqlSearchExclude = product.SqlSearchExclude;
            SqlSearchVersionInclude = product.SqlSearchVersionInclude;
            SqlSearchTarget = product.SqlSearchTarget;
            // AddRange fills the pattern's own list, but the RegistryDetection objects inside it
            // are the product's. Changing one of those objects therefore also changes the
            // product's entry.
            RegKeyDetection.AddRange(product.RegKeyDetection);
            SkipRegistryKeyValidation = product.SkipRegistryKeyValidation;
            SkipMsiCodeValidation = product.SkipMsiCodeValidation;
            // The product's installation behavior is copied unchanged here. Only FromSCCMProduct
            // passes it through ClampInstallationBehavior together with a requested behavior.
            AppInstallBehavior = product.InstallationBehavior;
            RunAs32On64 = product.RunAs32On64;
            UninstallUseMainFile = product.UninstallUseMainFile;
            UseUninstallString = product.UseUninstallString;
            SystemComponent = product.SystemComponent;
            // A new dictionary is created so that later header edits do not change the product's
            // dictionary.
            AdditionalDownloadHeaders = new Dictionary<string, string>(product.AdditionalDownloadHeaders);
            PublishingOptionsOverride = options.PublishingOptionsOverride;
            RandomByteCount = product.RandomByteCount;
            EnforcedUninstallArgument = product.EnforcedUninstallArgument;
            McpDefaultEnabled = product.McpDefaultEnabled;
            MetaData = options.MetaData;
            // The shortcut name is copied only when shortcut deletion is enabled, and
            // IsDeleteShortCutEnabled is derived from it.
            ShortcutFileName = options.IsDeleteShortCutEnabled ? product.ShortcutFileName : string.Empty;
            RegexAppToSearch = product.RegexAppToSearch;
            AdditionalArg = options.AdditionalArg;
            CommandLineOverride = options.CommandLineOverride;
            CustomName = options.CustomName;
            IntuneNamingConvention = options.IntuneNamingConvention;
            // Must follow the IntuneNamingConvention assignment, because that setter recomputes
            // this flag.
            InheritIntuneNamingConvention = options.InheritIntuneNamingConvention;
            // ConfigurationName is empty rather than null when there is no configuration.
            // CustomName above came from the options with no fallback, so an empty custom name
            // stays empty here, unlike in FromSCCMProduct.
            ConfigurationName = configuration?.Name ?? string.Empty;
            // Debug is invoked with ?., so when no handler is set the interpolated message is
            // never built. The message records both the inputs and the resulting CustomName and
            // ConfigurationName.
            ModelsLog.Debug?.Invoke(
                $"SearchPattern(Product,ProductConfiguration) ctor: product='{product.Name}' configId={configuration?.ConfigId:D} configuration.Name='{configuration?.Name}' effectiveOptions.CustomName='{options.CustomName}' => CustomName='{CustomName}' ConfigurationName='{ConfigurationName}'");
            TransformFile = options.TransformFile;
            CabTransformFile = options.CabTransformFile;
            // The policy is cloned, so later edits to the pattern do not change the options
            // object.
            BlockingProcessManagementPolicy = options.BlockingProcessManagementPolicy.Clone();

            // Publishing
            IsFeatured = options.IsFeatured;
            // AdditionalFiles and AdditionalFolders start as empty lists from their initializers,
            // so AddRange gives the pattern its own lists holding the options' strings.
            AdditionalFiles.AddRange(options.AdditionalFiles);
            AdditionalFolders.AddRange(options.AdditionalFolders);
            ExcludedFromAutoEnroll = options.ExcludedFromAutoEnroll;
            PreCommand = options.PreCommand;
            PreCommandArgument = options.PreCommandArgument;
            PreCommandUninstall = options.PreCommandUninstall;
            PreCommandArgumentUninstall = options.PreCommandArgumentUninstall;
            PostCommand = options.PostCommand;
            PostCommandArgument = options.PostCommandArgument;
            PostCommandUninstall = options.PostCommandUninstall;
            PostCommandArgumentUninstall = options.PostCommandArgumentUninstall;
            AbortOnPreScriptFail = options.AbortOnPreScriptFail;
            AbortOnPreScriptFailUninstall = options.AbortOnPreScriptFailUninstall;
            RunPreScriptBeforeSkipOrKill = options.RunPreScriptBeforeSkipOrKill;
            RunPreScriptBeforeSkipOrKillUninstall = options.RunPreScriptBeforeSkipOrKillUninstall;
            // Configuration display info is used only when it is non-empty. This constructor does
            // not chain to this(), so the list has no default English entry.
            DisplayInfoCollection.AddRange(
                configuration?.DisplayInfoCollection?.Count > 0
                    ? configuration.DisplayInfoCollection
                    : product.DisplayInfoCollection);

            // Self-updater actions are copied only when the feature is enabled. The override is
            // recorded whenever the product has any actions, even when the feature is off.
            if (options.IsDisableSelfUpdaterEnabled)
            {
                SelfUpdaterActions.AddRange(product.SelfUpdaterActions);
            }

            if (product.SelfUpdaterActions.Count != 0)
            {
                // When the product has no self-updater actions, the override keeps its default
                // null, whatever the options say.
                DisableSelfUpdaterOverride = options.DisableSelfUpdaterOverride;
            }

            // Configured return codes replace the product's codes completely and are never merged
            // with them.
            if (options.ReturnCodes.Any())
            {
                ReturnCodes.AddRange(options.ReturnCodes);
            }
            else
            {
                // Product codes are added one at a time in their original order, with no duplicate
                // check. Repeated codes stay in the in-memory list and are reduced to their first
                // entry only when SerializeReturnCodes writes them.
                foreach (var returnCodeEntry in product.ReturnCodes)
                {
                    ReturnCodes.Add(returnCodeEntry);
                }
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Written to XML right after the PreCommand element, and only when PreCommand is
        /// non-empty. Its value therefore persists only alongside a pre-command, and a pattern
        /// without one reloads with the default false.
        /// </summary>
        [CsvHelper(Order = 112, NullBoolFieldDependency = nameof(PreCommand))]
        public bool AbortOnPreScriptFail { get; set; }

        /// <summary>
        /// Gets or sets the applicable Architectures.
        /// </summary>
        /// <value>The applicable Architectures.</value>
        public ApplicableArchitectures ApplicableArchitectures { get; set; }

        /// <summary>
        /// A non-empty value is reported by GetCustomUpdateReasons and written as the AdditionalArg
        /// element. The Product constructor and both factories take it from the options object.
        /// </summary>
        [CsvHelper(Order = 200)]
        public string AdditionalArg { get; set; } = string.Empty;

        /// <summary>
        /// Gets or sets the additional download headers.
        /// </summary>
        /// <value>
        /// The additional download headers.
        /// </value>
        public Dictionary<string, string> AdditionalDownloadHeaders { get; set; } = new Dictionary<string, string>();

        /// <summary>
        /// Gets or sets the additional files needed for application installation
        /// </summary>
        [CsvHelper(Order = 205)]
        public List<string> AdditionalFiles { get; set; } = new List<string>();

        /// <summary>
        /// Gets or sets the additional folders needed for application installation
        /// </summary>
        [CsvHelper(Order = 210)]
        public List<string> AdditionalFolders { get; set; } = new List<string>();

        /// <summary>
        /// Starts as a new default policy. The Product constructor and both factories replace it
        /// with a clone of the options' policy, and Clone copies it again, so each pattern holds
        /// its own policy object. Any value other than None makes GetCustomUpdateReasons report a
        /// custom update.
        /// </summary>
        [CsvHelper(ConvertToJson = true, Order = 25)]
        public BlockingProcessManagementPolicy BlockingProcessManagementPolicy { get; set; } = new BlockingProcessManagementPolicy();

        [CsvHelper(Order = 201)]
        public string CommandLineOverride { get; set; } = string.Empty;

        /// <summary>
        /// Stored as the CabFile attribute of the TransformFile element. The writer therefore emits
        /// it only when TransformFile is non-empty, and the reader finds it only there.
        /// </summary>
        [CsvHelper(Order = 220)]
        public string CabTransformFile { get; set; } = string.Empty;

        /// <summary>
        /// System is both the initializer value and the value the writer leaves out, so a missing
        /// InstallationBehavior element reads back as System. In FromSCCMProduct, a User value also
        /// forces the logon requirement and user interaction.
        /// </summary>
        [CsvHelper(Order = 50)]
        public ScriptRunnerEnums.InstallationBehavior AppInstallBehavior { get; set; } = ScriptRunnerEnums.InstallationBehavior.System;

        /// <summary>
        /// LoggedOnOrOff is the initializer value and also the value the writer omits for
        /// ConfigMgrApp, so it survives a save and reload as a missing LogonRequirement element.
        /// </summary>
        [CsvHelper(Order = 51)]
        public Enums.LogonRequirement ConfigMgrAppLogonRequirement { get; set; } = Enums.LogonRequirement.LoggedOnOrOff;

        /// <summary>
        /// Normal is the initializer value and also the value the writer omits for ConfigMgrApp.
        /// </summary>
        [CsvHelper(Order = 52)]
        public Enums.ProgramVisibility ConfigMgrAppProgramVisibility { get; set; } = Enums.ProgramVisibility.Normal;

        /// <summary>
        /// Has no initializer, so a new pattern holds the enum's zero value. The writer leaves the
        /// RestartBehavior element out only when the value is BasedOnExitCode.
        /// </summary>
        [CsvHelper(Order = 53)]
        public Enums.RestartBehavior ConfigMgrAppRestartBehavior { get; set; }

        /// <summary>
        /// Read with Convert.ToBoolean from the AllowUserInteraction element, and written only for
        /// ConfigMgrApp when true. FromSCCMProduct sets it to true for per-user installs, whatever
        /// the options say.
        /// </summary>
        [CsvHelper(Order = 54)]
        public bool ConfigMgrAllowUserInteraction { get; set; }

        /// <summary>
        /// Copied from the options by the constructor and both factories regardless of the blocking
        /// policy. KillProcessList, by contrast, is cleared by the factories for some policies.
        /// </summary>
        [CsvHelper(Order = 26)]
        public string CustomizedKillProcessList { get; set; } = string.Empty;

        /// <summary>
        /// Copied from the options regardless of the policy. SkipProcessList, by contrast, is kept
        /// by the factories only under the Skip policy.
        /// </summary>
        [CsvHelper(Order = 27)]
        public string CustomizedSkipProcessList { get; set; } = string.Empty;

        /// <summary>
        /// Written as the CustomName element when non-empty. FromSCCMProduct may fill it from the
        /// configuration name, while the Product constructor and FromIntuneProduct take the
        /// options' value as it is.
        /// </summary>
        public string CustomName { get; set; } = string.Empty;
        /// <summary>
        /// Empty rather than null when the pattern was built without a configuration. The XML
        /// reader takes it from a ConfigurationName element.
        /// </summary>
        public string ConfigurationName { get; set; } = string.Empty;

        /// <summary>
        /// InitializePatternFromXml writes index 0 for each DisplayInfo element, so every
        /// constructor that reads XML adds one entry first. The writer skips entries whose IsEmpty
        /// is true.
        /// </summary>
        [CsvHelper(ConvertToJson = true)]
        public List<DisplayInfo> DisplayInfoCollection { get; set; } = new List<DisplayInfo>();

        [CsvHelper(Order = 7)]
        public string EnvironmentIdentifier { get; set; } = string.Empty;

        /// <summary>
        /// The initial value 5 is also the value the ConfigMgrApp writer omits, so an omitted
        /// EstimatedRuntime element reloads as 5. Only FromSCCMProduct copies it from the options,
        /// and the reader parses it with int.Parse without clamping.
        /// </summary>
        [CsvHelper(Order = 65)]
        public int EstimatedRuntime { get; set; } = 5;

        /// <summary>
        /// The reader appends to Items, so several IntuneAssignments elements add up.
        /// FromIntuneProduct replaces Items with the options' list, and Clone uses the collection's
        /// own Clone method. It is written only for IntuneApp and IntuneUpdate, and only when Items
        /// is non-empty.
        /// </summary>
        [CsvHelper(Order = 160, ConvertToJson = true)]
        public MobileAppAssignmentCollection IntuneAssignments { get; set; } = new MobileAppAssignmentCollection();

        /// <summary>
        /// Filled by appending on read and by AddRange in FromIntuneProduct. Written with
        /// CategoryId children, only for the two Intune product types and only when non-empty.
        /// </summary>
        [CsvHelper(Order = 180)]
        public List<string> IntuneCategoryIDs { get; set; } = new List<string>();

        /// <summary>
        /// Appended from EspId children on read. WriteEspIDs writes it only for the Intune product
        /// types, and only when the list is non-empty.
        /// </summary>
        [CsvHelper(Order = 170)]
        public List<string> IntuneAppEspIDs { get; set; } = new List<string>();

        /// <summary>
        /// Starts true. The IntuneNamingConvention setter recalculates it only when the stored
        /// string changes. The XML reader and FromIntuneProduct can then assign it explicitly after
        /// the convention has been set.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool InheritIntuneNamingConvention { get; set; } = true;

        /// <summary>
        /// When every entry is "0", or the list is empty, the writer skips the element, so the list
        /// reloads empty. FromIntuneProduct replaces the list only when the options hold some other
        /// id.
        /// </summary>
        [CsvHelper(Order = 175)]
        public List<string> IntuneAppRoleScopeTagIDs { get; set; } = new List<string>();

        /// <summary>
        /// Written only when EnableLogging is true and the value is non-empty. ConfigureLogging
        /// fills it from FailedInstallationsLogsFolder.
        /// </summary>
        [CsvHelper(Order = 15)]
        public string FailedInstallLogFolder { get; set; } = string.Empty;

        /// <summary>
        /// The factories keep the product's list only for blocking policies other than None and
        /// Skip, and FromSCCMProduct also keeps it when install behavior is enabled. Otherwise they
        /// store an empty string. The Product constructor copies it unconditionally.
        /// </summary>
        [CsvHelper(Order = 28)]
        public string KillProcessList { get; set; } = string.Empty;

        /// <summary>
        /// Has a non-empty initializer. The writer emits it whenever logging is on, even when it is
        /// empty, and GetLoggingOptions returns it only while EnableLogging is true.
        /// </summary>
        [CsvHelper(Order = 10, NullStringFieldDependency = nameof(EnableLogging))]
        public string LoggingFolder { get; set; } = @"C:\windows\ccm\logs\RallaTixInstallLogs";

        /// <summary>
        /// Comes from the product, not from the options. With EnableLogging true, a non-empty
        /// switch makes a non-MSI installer count as a custom update. It is written only while
        /// logging is enabled.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string LoggingSwitch { get; set; } = string.Empty;

        /// <summary>
        /// The initial value 120 is the value the ConfigMgrApp writer omits. It is separate from
        /// PublishingOptions.MaxRunTime, which has its own Win32MaxRuntime element and its own
        /// omission of 120.
        /// </summary>
        [CsvHelper(Order = 70)]
        public int MaxRuntime { get; set; } = 120;

        /// <summary>
        /// A non-empty value counts as a script for HasScript and as a custom update. It controls
        /// whether PreCommand, AbortOnPreScriptFail and PreCommandArg are written, and
        /// GetScriptName returns it for the PreCommand slot.
        /// </summary>
        [CsvHelper(Order = 100)]
        public string PreCommand { get; set; } = string.Empty;

        [CsvHelper(Order = 105)]
        public string PreCommandArgument { get; set; } = string.Empty;

        [CsvHelper(Order = 115)]
        public string PostCommand { get; set; } = string.Empty;

        /// <summary>
        /// Written as PostCommandArg only when PostCommand is non-empty, so an argument without a
        /// command is not saved.
        /// </summary>
        [CsvHelper(Order = 120)]
        public string PostCommandArgument { get; set; } = string.Empty;

        /// <summary>
        /// Set by the Product constructor and both factories from the configuration's Enabled
        /// value, or to true when there is no configuration. The XML reader and writer do not
        /// handle it.
        /// </summary>
        public bool ConfigurationEnabled { get; set; } = true;

        /// <summary>
        /// The reader replaces this list, while the constructor and factories append to the initial
        /// empty list. Any entry counts as a custom update, and the writer emits the list only when
        /// it is non-empty.
        /// </summary>
        [CsvHelper(ConvertToJson = true)]
        public List<ReturnCodeEntry> ReturnCodes { get; set; } = new List<ReturnCodeEntry>();

        /// <summary>
        /// Appended from RegistryDetection elements on read. Written only for ConfigMgrApp,
        /// IntuneApp and IntuneUpdate, so other product types save no detection rules.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public List<RegistryDetection> RegKeyDetection { get; set; } = new List<RegistryDetection>();

        /// <summary>
        /// The reader clears it before each SccmAdminCategories element, so the last one wins.
        /// Written with CategoryId children, only for ConfigMgrApp.
        /// </summary>
        [CsvHelper(Order = 75)]
        public List<string> SccmAdminCategories { get; set; } = new List<string>();

        /// <summary>
        /// A list whose entries are all "SMS00UNA", or an empty list, is not written and reloads
        /// empty. FromSCCMProduct copies the options' list only when it holds some other id.
        /// </summary>
        [CsvHelper(Order = 78)]
        public List<string> SccmAppRoleScopeTagIds { get; set; } = new List<string>();

        /// <summary>
        /// Update is the initializer value and is omitted by the writer.
        /// </summary>
        [CsvHelper(Order = 90)]
        public Enums.UpdateMode SccmAppUpdateMode { get; set; } = Enums.UpdateMode.Update;

        /// <summary>
        /// Written only for ConfigMgrApp and only when non-empty. FromSCCMProduct copies it from
        /// the options.
        /// </summary>
        [CsvHelper(Order = 95)]
        public string SccmFolder { get; set; } = string.Empty;

        /// <summary>
        /// Cleared before each read, like SccmAdminCategories, and written only for ConfigMgrApp.
        /// </summary>
        [CsvHelper(Order = 77)]
        public List<string> SccmUserCategories { get; set; } = new List<string>();

        /// <summary>
        /// Filled only when the options enable disabling of self-updaters, and any entry counts as
        /// a custom update. Written as the Self-Updater element and read back by
        /// GetSelfUpdaterActions, which appends.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public List<SelfUpdaterAction> SelfUpdaterActions { get; set; } = new List<SelfUpdaterAction>();

        /// <summary>
        /// Set by the factories from SilentUninstallArgument and by the XML reader, but not by the
        /// Product constructor. Written only for ConfigMgrApp, IntuneApp and IntuneUpdate, and only
        /// when non-empty.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string SilentUninstallArg { get; set; } = string.Empty;

        /// <summary>
        /// Copied by all three builders and written under the same product-type condition as
        /// SilentUninstallArg.
        /// </summary>
        public string EnforcedUninstallArgument { get; set; } = string.Empty;

        /// <summary>
        /// Empty unless the options enable shortcut deletion. Whether it is non-empty is what
        /// IsDeleteShortCutEnabled and GetCustomUpdateReasons test.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string ShortcutFileName { get; set; } = string.Empty;

        /// <summary>
        /// The factories keep the product's list only under the Skip policy and store an empty
        /// string otherwise.
        /// </summary>
        [CsvHelper(Order = 29)]
        public string SkipProcessList { get; set; } = string.Empty;

        /// <summary>
        /// A plain property, unlike Include: assigning an empty string clears it. The writer omits
        /// it when it is empty, so an empty value reloads as empty.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string SqlSearchInclude { get; set; } = string.Empty;

        /// <summary>
        /// A plain property that, like SqlSearchInclude, is cleared by an empty assignment.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string SqlSearchExclude { get; set; } = string.Empty;

        /// <summary>
        /// TargetDefault is the initializer value and is not written, so a missing SqlSearchTarget
        /// element keeps it.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public ScriptRunnerEnums.SQLSearchTargets SqlSearchTarget { get; set; } = ScriptRunnerEnums.SQLSearchTargets.TargetDefault;

        [CsvHelper(Exclude = true)]
        public string SqlSearchVersionInclude { get; set; } = "%";

        [CsvHelper(Exclude = true)]
        public string RegexAppToSearch { get; set; } = string.Empty;

        /// <summary>
        /// Counts as a custom update only for MSI/MSP packages. The writer emits it, with
        /// CabTransformFile as an attribute, whenever it is non-empty, regardless of product type.
        /// </summary>
        [CsvHelper(Order = 215)]
        public string TransformFile { get; set; } = string.Empty;

        /// <summary>
        /// With an initial value of true, a pattern whose XML has no RecommendedPreScriptDeclined
        /// element loads as accepted. The Product constructor copies the product's flag and path
        /// without checking acceptance.
        /// </summary>
        [CsvHelper(Order = 141, NullBoolFieldDependency = nameof(RecommendedPreScriptPath))]
        public bool IsRecommendedPreScriptAccepted { get; set; } = true;

        /// <summary>
        /// GetScriptName returns this path even when the script is declined. HasScript and
        /// GetCustomUpdateReasons test it only together with the accepted flag.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string RecommendedPreScriptPath { get; set; } = string.Empty;

        [CsvHelper(Exclude = true)]
        public string RecommendedPreScriptArgument { get; set; } = string.Empty;

        /// <summary>
        /// Initial value true. Saved under the RecommendedPreScriptAbortOnFail element name, and
        /// only while the script is accepted and has a path.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool RecommendedPreScriptSkipOnBadExit { get; set; } = true;

        /// <summary>
        /// Follows the same accepted-flag rule as IsRecommendedPreScriptAccepted, using the
        /// RecommendedPostScriptDeclined marker.
        /// </summary>
        [CsvHelper(Order = 151, NullBoolFieldDependency = nameof(RecommendedPostScriptPath))]
        public bool IsRecommendedPostScriptAccepted { get; set; } = true;

        [CsvHelper(Exclude = true)]
        public string RecommendedPostScriptPath { get; set; } = string.Empty;

        [CsvHelper(Exclude = true)]
        public string RecommendedPostScriptArgument { get; set; } = string.Empty;

        [CsvHelper(Exclude = true)]
        public string RequiredPreScriptPath { get; set; } = string.Empty;

        [CsvHelper(Exclude = true)]
        public string RequiredPreScriptArgument { get; set; } = string.Empty;

        /// <summary>
        /// Initial value true. Saved as RequiredPreScriptAbortOnFail whenever RequiredPreScriptPath
        /// is non-empty, even when it still holds the default.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool RequiredPreScriptSkipOnBadExit { get; set; } = true;

        [CsvHelper(Exclude = true)]
        public string RequiredPostScriptPath { get; set; } = string.Empty;

        [CsvHelper(Exclude = true)]
        public string RequiredPostScriptArgument { get; set; } = string.Empty;

        /// <summary>
        /// Written as PreCommandArgUninstall only when PreCommandUninstall is non-empty.
        /// </summary>
        [CsvHelper(Order = 130)]
        public string PreCommandArgumentUninstall { get; set; } = string.Empty;

        [CsvHelper(Order = 125)]
        public string PreCommandUninstall { get; set; } = string.Empty;

        /// <summary>
        /// Written right after PreCommandUninstall, and only when that is non-empty, so without an
        /// uninstall pre-command it reloads as false.
        /// </summary>
        [CsvHelper(Order = 140, NullBoolFieldDependency = nameof(PreCommandUninstall))]
        public bool AbortOnPreScriptFailUninstall { get; set; }

        [CsvHelper(Order = 150)]
        public string PostCommandArgumentUninstall { get; set; } = string.Empty;

        [CsvHelper(Order = 145)]
        public string PostCommandUninstall { get; set; } = string.Empty;

        /// <summary>
        /// Stored as the RunBeforeSkipOrKillUninstall attribute of PreCommandUninstall, and written
        /// only when true.
        /// </summary>
        [CsvHelper(Order = 135, NullBoolFieldDependency = nameof(PreCommandUninstall))]
        public bool RunPreScriptBeforeSkipOrKillUninstall { get; set; }

        /// <summary>
        /// Null means not set. The writer emits the retention elements only for true.
        /// FromSCCMProduct copies it only when the retention range and the delete-deployments
        /// setting are also set.
        /// </summary>
        [CsvHelper(Order = 97)]
        public bool? EnableSccmAppRetention { get; set; }

        /// <summary>
        /// A presence flag: the reader sets it to true from an EnforceIntuneAssignments element
        /// with any content. The writer emits an empty element only for the Intune product types.
        /// </summary>
        [CsvHelper(Order = 165)]
        public bool EnforceIntuneAssignments { get; set; }

        /// <summary>
        /// Saved as the excluded attribute only when true. On read, a malformed value is swallowed
        /// and the property keeps its current value.
        /// </summary>
        public bool ExcludedFromAutoEnroll { get; set; }

        /// <summary>
        /// Include holds a SQL LIKE-style title pattern. IsMatch converts it with GetRegExpPattern,
        /// so "%" and "_" act as wildcards and the other listed regex metacharacters are escaped.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string Include
        {
            get
            {
                return _include;
            }
            set
            {
                // Null or empty assignments are ignored, so the rule can only be replaced, never
                // cleared. A configuration with an empty IncludeRule keeps the earlier value,
                // which is the default empty string in a new instance.
                if (!string.IsNullOrEmpty(value))
                {
                    _include = value;
                }
            }
        }

        /// <summary>
        /// Null means no override. The writer emits it only for IntuneApp and IntuneUpdate.
        /// FromIntuneProduct stores null when the options equal the tenant settings for both
        /// applications and updates.
        /// </summary>
        [CsvHelper(Order = 163, ConvertToJson = true)]
        public PublishingOptions PublishingOptionsOverride { get; set; }

        /// <summary>
        /// Null means no override. Written only for ConfigMgrApp, and FromSCCMProduct assigns
        /// either a clone of the options' override or null.
        /// </summary>
        [CsvHelper(Order = 225, ConvertToJson = true)]
        public ConfigMgrDistributionOverride DistributionOverride { get; set; }

        [CsvHelper(Order = 185)]
        public string IntuneNamingConvention
        {
            get
            {
                return _intuneNamingConvention;
            }
            set
            {
                // Null is normalised to an empty string, so the getter never returns null.
                var newValue = value ?? string.Empty;
                if (!string.Equals(_intuneNamingConvention, newValue, StringComparison.Ordinal))
                {
                    // InheritIntuneNamingConvention is recomputed only when the stored value
                    // actually changes. Setting the same string again keeps an inherit flag that
                    // was set explicitly in between. An empty or null value turns inheritance on,
                    // and any non-empty value turns it off.
                    InheritIntuneNamingConvention = newValue.Length == 0;
                }
                // The value is stored after the comparison, so that the comparison sees the
                // previous value rather than the new one.
                _intuneNamingConvention = newValue;
            }
        }

        /// <summary>
        /// Read with bool.Parse from IsFeatured, and written only for ConfigMgrApp, IntuneApp and
        /// IntuneUpdate when true. Both factories copy it from the options.
        /// </summary>
        public bool IsFeatured { get; set; }

        /// <summary>
        /// Null means no pause. Any value, even one already in the past, counts as a custom update.
        /// The writer stores it as Unix seconds in the IsPaused element.
        /// </summary>
        public DateTime? PauseTimestamp { get; set; }

        /// <summary>
        /// Example: with PauseTimestamp set three days after today, IsPaused is true and
        /// PauseExpired is false. Once DateTime.Today reaches that value, the two swap.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool IsPaused
        {
            get
            {
                if (!PauseTimestamp.HasValue)
                {
                    return false;
                }
                // A pause lasts while today's date is before the stored timestamp. Only the date
                // part of today is compared, so a timestamp of midnight ends the pause on that
                // day.
                return DateTime.Today < PauseTimestamp.Value;
            }
        }

        /// <summary>
        /// Stays true after the pause ends, until ClearPause or UpdateFlags resets PauseTimestamp.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool PauseExpired
        {
            get
            {
                if (!PauseTimestamp.HasValue)
                {
                    return false;
                }
                // This is the exact complement of IsPaused whenever a timestamp exists. Both are
                // false when there is none.
                return DateTime.Today >= PauseTimestamp.Value;
            }
        }

        /// <summary>
        /// When false, the writer emits none of the logging elements, and GetLoggingOptions returns
        /// a default LoggingOptions even if folders are stored. The reader sets it with bool.Parse
        /// from the EnableLogging element.
        /// </summary>
        [CsvHelper(Order = 5)]
        public bool EnableLogging { get; set; }

        /// <summary>
        /// Exclude holds a LIKE-style pattern. IsMatch rejects any title that matches it, and an
        /// empty Exclude rejects nothing.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string Exclude
        {
            get
            {
                return _exclude;
            }
            set
            {
                // As with Include, an empty or null value never clears an existing Exclude rule.
                if (!string.IsNullOrEmpty(value))
                {
                    _exclude = value;
                }
            }
        }

        [CsvHelper(Exclude = true)]
        public bool McpDefaultEnabled { get; set; }

        /// <summary>
        /// Read with bool.Parse for any product type, but written only for WsusUpdate when true, so
        /// saving under another product type leaves it out.
        /// </summary>
        public bool MetaData { get; set; }

        [CsvHelper(Order = 195)]
        public Enums.OSRequirement OSRequirement { get; set; }

        /// <summary>
        /// Stored as the prefixInstallLog attribute of EnableLogging, so it is saved only while
        /// logging is enabled.
        /// </summary>
        [CsvHelper(Order = 16)]
        public bool PrefixInstallLog { get; set; }

        [CsvHelper(Order = 1)]
        public string Product { get; set; }

        /// <summary>
        /// Saved as the productId attribute in Guid's default hyphenated format. MatchesProduct
        /// compares ids only when this id and three others are all present.
        /// </summary>
        [CsvHelper(Order = 0)]
        public Guid? ProductId { get; set; }

        /// <summary>
        /// Saved as the catalogProductId attribute when set. A malformed value on read leaves it
        /// unchanged, which is null for a fresh pattern.
        /// </summary>
        public Guid? CatalogProductId { get; set; }

        /// <summary>
        /// Null when there is no configuration. Saved as the configId attribute when set.
        /// </summary>
        public Guid? ConfigId { get; set; }

        /// <summary>
        /// Both factories set it to true. Saved as resolvedSnapshot only when true.
        /// </summary>
        public bool IsResolvedSnapshot { get; set; }

        [CsvHelper(Exclude = true)]
        public int RandomByteCount { get; set; }

        /// <summary>
        /// Saved as an attribute of RepublishRequested, so it persists only while RepublishProduct
        /// is true. UpdateFlags resets it to false when newFlags has no republish flag.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool RecreateAssignments { get; set; }

        /// <summary>
        /// Saved as RecreateDetectionScriptRequested, only for ConfigMgrApp, IntuneApp and
        /// IntuneUpdate, and only when true.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool RecreateDetectionScript { get; set; }

        /// <summary>
        /// Controls the RepublishRequested element, which also carries Supersedes and
        /// RecreateAssignments.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool RepublishProduct { get; set; }

        /// <summary>
        /// Saved as a PublishNow element only when true. UpdateFlags overwrites it from newFlags.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool PublishNow { get; set; }

        /// <summary>
        /// A presence flag: read as true from a RunAs32On64 element, and written as an empty
        /// element only for ConfigMgrApp.
        /// </summary>
        public bool RunAs32On64 { get; set; }

        /// <summary>
        /// Stored as the RunBeforeSkipOrKill attribute of PreCommand, and written only when it is
        /// true and PreCommand is non-empty.
        /// </summary>
        [CsvHelper(Order = 110, NullBoolFieldDependency = nameof(PreCommand))]
        public bool RunPreScriptBeforeSkipOrKill { get; set; }

        /// <summary>
        /// Read with Convert.ToBoolean, and written only for ConfigMgrApp when true.
        /// </summary>
        [CsvHelper(Order = 79)]
        public bool SccmEnforceRoleScopeTags { get; set; }

        /// <summary>
        /// Nullable so that a retention group can be left unset. While retention is on, the writer
        /// emits False for null.
        /// </summary>
        [CsvHelper(Order = 80)]
        public bool? SccmAppRetentionDeleteDeployments { get; set; }

        [CsvHelper(Order = 82)]
        public bool? SccmAppRetentionRemoveAdminCategories { get; set; }

        /// <summary>
        /// Clamped to 0..10 on read, but not when it is assigned or written.
        /// </summary>
        [CsvHelper(Order = 85)]
        public int? SccmAppRetentionRange { get; set; }

        /// <summary>
        /// Clamped to 0..32 only on read. The writer emits any non-null value for ConfigMgrApp.
        /// </summary>
        [CsvHelper(Order = 87)]
        public int? SccmAppUpgradeDelay { get; set; }

        [CsvHelper(Exclude = true)]
        public bool? DisableSelfUpdaterOverride { get; set; }

        /// <summary>
        /// FromSCCMProduct copies the options' EnableInstallBehavior into it; the same switch also
        /// decides there whether the product's kill list is kept.
        /// </summary>
        [CsvHelper(Order = 20)]
        public bool SetInstallBehavior { get; set; }

        /// <summary>
        /// A presence flag, read as true from an element with any content. Written as an empty
        /// element only for ConfigMgrApp, IntuneApp and IntuneUpdate, and only when true.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool SkipRegistryKeyValidation { get; set; }

        [CsvHelper(Exclude = true)]
        public bool SkipMsiCodeValidation { get; set; }

        [CsvHelper(Order = 199)]
        public bool IsDeleteShortCutEnabled
        {
            get
            {
                // Derived from ShortcutFileName, so it has no setter.
                return !string.IsNullOrEmpty(ShortcutFileName);
            }
        }

        /// <summary>
        /// Saved as the Supersedes attribute of RepublishRequested, only when true.
        /// </summary>
        [CsvHelper(Exclude = true)]
        public bool SupersedesOriginalUpdate { get; set; }

        [CsvHelper(Exclude = true)]
        public int? SystemComponent { get; set; }

        [CsvHelper(Exclude = true)]
        public bool UninstallUseMainFile { get; set; }

        [CsvHelper(Exclude = true)]
        public bool UseUninstallString { get; set; }

        /// <summary>
        /// A required vendor attribute on read. ToString and MatchesProduct use it, the latter with
        /// case-insensitive ordinal comparison.
        /// </summary>
        [CsvHelper(Order = 4)]
        public string Vendor { get; set; }

        /// <summary>
        /// The internal setter keeps code outside this assembly from assigning it. Within this
        /// class, the constructors, the XML reader and UpdateIdValues set it.
        /// </summary>
        [CsvHelper(Order = 3)]
        public Guid? VendorId { get; internal set; }

        /// <summary>
        /// Written as VerboseLogging only when both it and EnableLogging are true.
        /// </summary>
        [CsvHelper(Order = 6)]
        public bool VerboseLogging { get; set; }

        #endregion

        #region Public methods

        /// <summary>
        /// Setting the timestamp to null makes IsPaused and PauseExpired both false. It also
        /// removes the pause reason from GetCustomUpdateReasons and stops the writer from emitting
        /// IsPaused.
        /// </summary>
        public void ClearPause()
        {
            PauseTimestamp = default;
        }

        /// <summary>
        /// Overwrites all five logging fields from the argument, even with null or empty values.
        /// The argument's FailedInstallationsLogsFolder maps to FailedInstallLogFolder, and a null
        /// argument throws on the first read.
        /// </summary>
        public void ConfigureLogging(LoggingOptions loggingOptions)
        {
            EnableLogging = loggingOptions.EnableLogging;
            FailedInstallLogFolder = loggingOptions.FailedInstallationsLogsFolder;
            LoggingFolder = loggingOptions.LoggingFolder;
            PrefixInstallLog = loggingOptions.PrefixInstallLog;
            VerboseLogging = loggingOptions.VerboseLogging;
        }

        /// <summary>
        /// True when at least one reason exists. Enumeration stops at the first reason found.
        /// </summary>
        public bool IsCustomUpdate(bool isMsiOrMspFile)
        {
            return GetCustomUpdateReasons(isMsiOrMspFile).Any();
        }

        /// <summary>
        /// Enumerates the reasons why this pattern cannot accept the regular vendor-provided update.
        /// Empty when the pattern accepts auto-updates.
        /// </summary>
        public IEnumerable<string> GetCustomUpdateReasons(bool isMsiOrMspFile)
        {
            // GetCustomUpdateReasons is an iterator, so no check runs until the caller enumerates,
            // and each check reads the property values current at that moment. The order of the
            // checks fixes the order of the messages. For example, a pattern with a PostCommand
            // and return codes yields the post-install message first and the return-code message
            // last.
            if (!string.IsNullOrEmpty(PreCommand))
            {
                yield return "a pre-install command is configured";
            }
            if (!string.IsNullOrEmpty(PostCommand))
            {
                yield return "a post-install command is configured";
            }
            if (PauseTimestamp.HasValue)
            {
                yield return "install pausing is configured";
            }
            // Every policy other than None counts, including Skip. The message contains the
            // policy's enum name.
            if (BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                yield return $"the blocking process management policy is set to {BlockingProcessManagementPolicy.Policy}";
            }
            // This is the same test as IsDeleteShortCutEnabled.
            if (!string.IsNullOrEmpty(ShortcutFileName))
            {
                yield return "a desktop shortcut is configured";
            }
            if (SelfUpdaterActions.Count != 0)
            {
                yield return "self-updater actions are configured";
            }
            // Logging counts as a customisation for MSI/MSP packages whenever it is enabled. Other
            // installers count only when they also have a custom logging switch.
            if (EnableLogging && (isMsiOrMspFile || !string.IsNullOrEmpty(LoggingSwitch)))
            {
                // Worked cases: logging on with an MSI gives the MSI message even when
                // LoggingSwitch is empty. Logging on with another installer and LoggingSwitch
                // "/log" gives the switch message. Logging on with another installer and no switch
                // yields nothing.
                yield return isMsiOrMspFile ? "logging is enabled for this MSI/MSP" : "a custom logging switch is configured";
            }
            if (!string.IsNullOrEmpty(AdditionalArg))
            {
                yield return "additional command-line arguments are configured";
            }
            if (!string.IsNullOrEmpty(CommandLineOverride))
            {
                yield return "the command line is overridden";
            }
            // A recommended script counts only when it is accepted and also has a path.
            if (IsRecommendedPreScriptAccepted && !string.IsNullOrEmpty(RecommendedPreScriptPath))
            {
                yield return "a recommended pre-install script is accepted";
            }
            if (IsRecommendedPostScriptAccepted && !string.IsNullOrEmpty(RecommendedPostScriptPath))
            {
                yield return "a recommended post-install script is accepted";
            }
            // Required scripts count by path alone, because they have no accepted flag.
            if (!string.IsNullOrEmpty(RequiredPreScriptPath))
            {
                yield return "a required pre-install script is configured";
            }
            if (!string.IsNullOrEmpty(RequiredPostScriptPath))
            {
                yield return "a required post-install script is configured";
            }
            // A transform counts only for MSI/MSP packages, because other installers do not apply
            // it.
            if (isMsiOrMspFile && !string.IsNullOrEmpty(TransformFile))
            {
                yield return "an MSI transform file is configured";
            }
            // Any entry counts, including return codes that the constructor or the factories
            // copied from the product's own list.
            if (ReturnCodes.Any())
            {
                yield return "custom return codes are configured";
            }
        }

        /// <summary>
        /// Uses the current Include and Exclude. With the default empty Include, the include regex
        /// is "^$", so only an empty title matches.
        /// </summary>
        public bool IsMatch(string title)
        {
            return IsMatch(title, Include, Exclude);
        }

        public static bool IsMatch(string title, string includePattern, string excludePattern)
        {
            // The pattern is anchored at both ends, so it has to match the whole title. For
            // example, "Foo%" matches "Foo Reader 11" but "Foo" does not. Matching ignores case.
            var includeRegex = new Regex("^" + GetRegExpPattern(includePattern) + "$", RegexOptions.IgnoreCase);
            // Both patterns must be non-null, because EscapeCharacters calls Replace on them, and
            // title must be non-null for Regex.IsMatch. An empty exclude pattern would give "^$",
            // which matches an empty title, so the return expression tests IsNullOrEmpty instead
            // of relying on that regex. Example: include "Foo%" with exclude "Foo Beta%" accepts
            // "Foo 2" and rejects "Foo Beta 2".
            var excludeRegex = new Regex("^" + GetRegExpPattern(excludePattern) + "$", RegexOptions.IgnoreCase);
            var isIncludeMatch = includeRegex.IsMatch(title);
            var isExcludeMatch = excludeRegex.IsMatch(title);

            // Intentional bit-wise AND
            return includeRegex.IsMatch(title) & (String.IsNullOrEmpty(excludePattern) || !excludeRegex.IsMatch(title));
        }

        /// <summary>
        /// Gets the reg exp pattern.
        /// </summary>
        /// <param name="pattern">The pattern.</param>
        /// <returns></returns>
        public static string GetRegExpPattern(string pattern)
        {
            // SQL LIKE style wildcards are converted after escaping: % becomes .* and _ becomes a
            // single character. For example, "Foo_%" becomes "Foo..*". Escaping must come first,
            // or the "." and "*" produced here would be escaped again.
            return EscapeCharacters(pattern).Replace("%", ".*").Replace("_", ".");
        }

        /// <summary>
        /// Escapes the characters.
        /// </summary>
        /// <param name="pattern">The pattern.</param>
        /// <returns></returns>
        public static string EscapeCharacters(string pattern)
        {
            // Only these metacharacters are escaped. "\", "]" and "}" pass through unchanged, so a
            // backslash in a pattern is still read by the regex engine. "%" and "_" are not in the
            // list because GetRegExpPattern turns them into wildcards afterwards.
            var patternArray = new[] { "^", "$", "(", ")", "<", ">", "[", "{", "|", "*", "?", "." , "+" };

            foreach (var pat in patternArray)
            {
                // Each character is replaced across the whole string in list order. No replacement
                // string contains a later entry, so nothing gets escaped twice.
                pattern = pattern.Replace(pat, "\\" + pat);
            }

            // Example: "App (x64) 1.0+" becomes "App \(x64\) 1\.0\+". GetRegExpPattern then passes
            // it through unchanged, because it contains no "%" or "_".
            return pattern;
        }

        /// <summary>
        /// Writes a wrapper element named by the caller, holding one ReturnCode element per
        /// distinct code with Code, Type and IsCustomerDefined attributes; this is the shape
        /// DeserializeReturnCodes reads. Example: entries with codes 5, 5, null and 7 produce two
        /// ReturnCode elements, one for 5 and one for 7.
        /// </summary>
        public static void SerializeReturnCodes(XmlWriter writer, string rootElementName, List<ReturnCodeEntry> returnCodes)
        {
            // With no codes, no root element is written at all. A reader then finds no ReturnCodes
            // element and keeps its default list.
            if (returnCodes == null || !returnCodes.Any())
            {
                return;
            }

            // Once this point is reached, the wrapper element is written even if every entry lacks
            // a code. The result is an empty element, which reads back as an empty list.
            writer.WriteStartElement(rootElementName);

            // Only the first entry for each code is written, and later duplicates are dropped.
            // Entries without a code are never written.
            var seenCodes = new List<int>();

            foreach (var entry in returnCodes)
            {
                if (!entry.Code.HasValue)
                {
                    continue;
                }

                if (seenCodes.Contains(entry.Code.Value))
                {
                    continue;
                }

                writer.WriteStartElement("ReturnCode");
                writer.WriteAttributeString("Code", entry.Code.ToString());
                // Type is written by enum name. IsCustomerDefined uses bool.ToString, giving
                // "True" or "False", which bool.TryParse accepts on read.
                writer.WriteAttributeString("Type", entry.Type.ToString());
                writer.WriteAttributeString("IsCustomerDefined", entry.IsCustomerDefined.ToString());
                writer.WriteEndElement();

                seenCodes.Add(entry.Code.Value);
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads the shape written by SerializeReturnCodes and skips bad entries instead of
        /// failing, so the result can be shorter than the number of ReturnCode children.
        /// </summary>
        public static List<ReturnCodeEntry> DeserializeReturnCodes(XElement rootElement)
        {
            var results = new List<ReturnCodeEntry>();

            // A null root, such as a missing element passed in by a caller, yields an empty list
            // rather than null.
            if (rootElement == null)
            {
                return results;
            }

            // Only direct children named ReturnCode are read; any other children are ignored.
            foreach (var element in rootElement.Elements("ReturnCode"))
            {
                // A missing Code attribute passes null to int.TryParse, which fails and skips the
                // entry; non-numeric text is skipped the same way.
                if (!int.TryParse(element.Attribute("Code")?.Value, out var code))
                {
                    continue;
                }

                // Enum.TryParse without ignoreCase matches names case-sensitively. It also accepts
                // a numeric string, even one that matches no named value.
                if (!Enum.TryParse(element.Attribute("Type")?.Value, out Enums.ReturnCodeType type))
                {
                    continue;
                }

                // The first occurrence of a code wins, which matches the writer's duplicate rule.
                // Entries with an unparsable code or an unknown Type are skipped silently instead
                // of failing the whole load.
                if (results.Exists(rc => rc.Code.HasValue && rc.Code.Value == code))
                {
                    continue;
                }

                // IsCustomerDefined is false whenever the attribute is missing or not a valid
                // boolean.
                var isCustomerDefined = bool.TryParse(element.Attribute("IsCustomerDefined")?.Value, out var customerDefined) && customerDefined;
                // Example: Code="5" with a valid Type and no IsCustomerDefined attribute gives an
                // entry with code 5, that type and false. A second Code="5" later in the element
                // is skipped.
                results.Add(new ReturnCodeEntry(code, type, isCustomerDefined));
            }

            return results;
        }

        private void InitializePatternFromXml(XElement patternNode)
        {
            // The vendor and product attributes are required. A missing one throws here, and
            // nothing after it is read.
            Vendor = patternNode.Attribute("vendor").Value;
            Product = patternNode.Attribute("product").Value;

            // Each optional id attribute is parsed in its own try block, so one malformed GUID
            // leaves only that property unset instead of aborting the load.
            try
            {
                if (patternNode.Attribute("productId") != null)
                {
                    // Guid.Parse accepts the hyphenated form that Guid.ToString writes in
                    // WriteXmlFormattedPattern. The Value.ToString() call returns the string
                    // unchanged.
                    ProductId = Guid.Parse(patternNode.Attribute("productId").Value.ToString());
                }
            }
            catch
            {
            }

            try
            {
                if (patternNode.Attribute("catalogProductId") != null)
                {
                    CatalogProductId = Guid.Parse(patternNode.Attribute("catalogProductId").Value.ToString());
                }
            }
            catch
            {
            }

            try
            {
                if (patternNode.Attribute("configId") != null)
                {
                    ConfigId = Guid.Parse(patternNode.Attribute("configId").Value.ToString());
                }
            }
            catch
            {
            }

            try
            {
                if (patternNode.Attribute("vendorId") != null)
                {
                    VendorId = Guid.Parse(patternNode.Attribute("vendorId").Value.ToString());
                }
            }
            catch
            {
            }

            try
            {
                if (patternNode.Attribute("resolvedSnapshot") != null)
                {
                    // bool.Parse accepts "true" and "false" in any case and with surrounding white
                    // space. Other text throws, and the empty catch keeps the current value.
                    IsResolvedSnapshot = bool.Parse(patternNode.Attribute("resolvedSnapshot").Value);
                }
            }
            catch
            {
            }

            try
            {
                if (patternNode.Attribute("excluded") != null)
                {
                    ExcludedFromAutoEnroll = bool.Parse(patternNode.Attribute("excluded").Value);
                }
            }
            catch
            {
            }

            // Element names are matched case-sensitively on their local name. Unknown elements are
            // ignored. Apart from the blocks that catch internally, a malformed value throws and
            // stops the load at that element.
            foreach (var currentElement in patternNode.Elements())
            {
                // Element order matters where one case overwrites what another set: the
                // recommended-script path and Declined markers, IntuneNamingConvention and its
                // inherit flag, and OSRequirement against the Requires* flags. A repeated element
                // that assigns keeps the last value, while the Intune id, assignment, file,
                // folder, self-updater and registry lists append.
                switch (currentElement.Name.LocalName)
                {
                    case "IsPaused":
                        // IsPaused holds a Unix timestamp in seconds, not a boolean. For example,
                        // "86400" gives 1970-01-02.
                        PauseTimestamp = DateFromUnix(currentElement.Value);

                        break;
                    case "IsFeatured":
                        IsFeatured = bool.Parse(currentElement.Value);

                        break;
                    case "Include":
                        Include = currentElement.Value;

                        break;
                    case "IntuneAssignments":
                        // Appends rather than replaces. A malformed IntuneAssignment child is
                        // logged and skipped inside GetIntuneAssignments, so the rest still load.
                        IntuneAssignments.Items.AddRange(GetIntuneAssignments(currentElement));
                        break;
                    case "IntuneAppEspIDs":
                        IntuneAppEspIDs.AddRange(GetAppEspIDs(currentElement));
                        break;
                    case "IntuneRoleScopeTagIDs":
                        IntuneAppRoleScopeTagIDs.AddRange(GetRoleScopeTagIDs(currentElement));
                        break;
                    case "PublishingOptions":
                        // Replaces any earlier override with a fresh object from
                        // GetPublishingOptions, in which missing application and update settings
                        // already hold their fallback values.
                        PublishingOptionsOverride = GetPublishingOptions(currentElement);

                        break;
                    case "ContentDistributionOverride":
                        DistributionOverride = GetContentDistributionOverride(currentElement);

                        break;
                    case "IntuneCategoryIDs":
                        IntuneCategoryIDs.AddRange(GetCategories(currentElement));

                        break;
                    case "SqlSearchInclude":
                        SqlSearchInclude = currentElement.Value;

                        break;
                    case "Exclude":
                        Exclude = currentElement.Value;

                        break;
                    case "SqlSearchExclude":
                        SqlSearchExclude = currentElement.Value;

                        break;
                    case "SqlSearchTarget":
                        SqlSearchTarget = (ScriptRunnerEnums.SQLSearchTargets)Enum.Parse(typeof(ScriptRunnerEnums.SQLSearchTargets), currentElement.Value);

                        break;
                    case "SqlSearchVersionInclude":
                        SqlSearchVersionInclude = currentElement.Value;

                        break;
                    case "SilentUninstallArg":
                        SilentUninstallArg = currentElement.Value;

                        break;
                    case "EnforcedUninstallArgument":
                        EnforcedUninstallArgument = currentElement.Value;

                        break;
                    case "UninstallUseMainFile":
                        // Flag elements like this one mean true by their presence alone, and their
                        // text content is not read. The writer emits them with empty content.
                        UninstallUseMainFile = true;

                        break;
                    case "DisplayInfo":
                        // The DisplayInfo element replaces the default English entry added by the
                        // constructor instead of adding one. Several DisplayInfo elements
                        // overwrite each other, and only the last one is kept.
                        DisplayInfoCollection[0] = new DisplayInfo(currentElement);

                        break;
                    case "MetaData":
                        MetaData = bool.Parse(currentElement.Value);

                        break;
                    case "BlockingProcessManagementPolicy":
                        // isVendor keeps its default false here, so
                        // PreventConflictingProcessRestart is taken from the XML. A malformed
                        // policy is logged inside GetBlockingProcessManagementPolicy and does not
                        // stop the load.
                        BlockingProcessManagementPolicy = GetBlockingProcessManagementPolicy(currentElement);

                        break;
                    case "CustomizedKillProcessList":
                        CustomizedKillProcessList = currentElement.Value;

                        break;
                    case "CustomizedSkipProcessList":
                        CustomizedSkipProcessList = currentElement.Value;

                        break;
                    case "KillProcessList":
                        KillProcessList = currentElement.Value;

                        break;
                    case "SkipProcessList":
                        SkipProcessList = currentElement.Value;

                        break;
                    case "PreCommand":
                        PreCommand = currentElement.Value;
                        // The attribute is optional. Without it, the flag keeps its current value,
                        // which is false for a fresh pattern; this matches the writer, which omits
                        // the attribute when the flag is false.
                        if (currentElement.Attribute("RunBeforeSkipOrKill") != null)
                        {
                            RunPreScriptBeforeSkipOrKill = bool.Parse(currentElement.Attribute("RunBeforeSkipOrKill").Value);
                        }

                        break;
                    case "PreCommandArg":
                        PreCommandArgument = currentElement.Value;

                        break;
                    case "PostCommand":
                        PostCommand = currentElement.Value;

                        break;
                    case "PostCommandArg":
                        PostCommandArgument = currentElement.Value;

                        break;

                    case "PreCommandUninstall":
                        PreCommandUninstall = currentElement.Value;
                        if (currentElement.Attribute("RunBeforeSkipOrKillUninstall") != null)
                        {
                            RunPreScriptBeforeSkipOrKillUninstall = bool.Parse(currentElement.Attribute("RunBeforeSkipOrKillUninstall").Value);
                        }

                        break;
                    case "PreCommandArgUninstall":
                        PreCommandArgumentUninstall = currentElement.Value;

                        break;
                    case "PostCommandUninstall":
                        PostCommandUninstall = currentElement.Value;

                        break;
                    case "PostCommandArgUninstall":
                        PostCommandArgumentUninstall = currentElement.Value;

                        break;
                    case "ReturnCodes":
                        // This replaces the list instead of appending to it, so a repeated
                        // ReturnCodes element keeps only the last one.
                        ReturnCodes = DeserializeReturnCodes(currentElement);

                        break;
                    case "RunAs32On64":
                        RunAs32On64 = true;

                        break;
                    case "ShortcutFileName":
                        ShortcutFileName = currentElement.Value;

                        break;
                    case "Self-Updater":
                        // The element name contains a hyphen and must match the writer's
                        // Self-Updater exactly. Actions append, so repeated elements add up.
                        SelfUpdaterActions.AddRange(GetSelfUpdaterActions(currentElement));

                        break;
                    case "IsDisableSelfUpdaterEnabled":
                        // Convert.ToBoolean(string) accepts "true" or "false" in any case. It
                        // throws FormatException on any other text, including an empty element,
                        // and that stops the load.
                        DisableSelfUpdaterOverride = Convert.ToBoolean(currentElement.Value);

                        break;
                    case "AbortOnPreScriptFail":
                        AbortOnPreScriptFail = bool.Parse(currentElement.Value);

                        break;
                    case "AbortOnPreScriptFailUninstall":
                        AbortOnPreScriptFailUninstall = bool.Parse(currentElement.Value);

                        break;
                    case "EnableLogging":
                        // The writer emits this element only with "true", because it writes it
                        // only when logging is on. The prefixInstallLog attribute is optional.
                        EnableLogging = bool.Parse(currentElement.Value);
                        if (currentElement.Attribute("prefixInstallLog") != null)
                        {
                            PrefixInstallLog = bool.Parse(currentElement.Attribute("prefixInstallLog").Value);
                        }
                        break;
                    case "VerboseLogging":
                        VerboseLogging = bool.Parse(currentElement.Value);

                        break;
                    case "LoggingFolder":
                        LoggingFolder = currentElement.Value;

                        break;
                    case "LoggingSwitch":
                        LoggingSwitch = currentElement.Value;

                        break;
                    case "FailedInstallLogFolder":
                        FailedInstallLogFolder = currentElement.Value;

                        break;
                    case "RecreateDetectionScriptRequested":
                        RecreateDetectionScript = bool.Parse(currentElement.Value);

                        break;
                    case "RepublishRequested":
                        // Supersedes and RecreateAssignments are stored as attributes of this
                        // element, so the writer can persist them only while RepublishProduct is
                        // true.
                        RepublishProduct = bool.Parse(currentElement.Value);
                        if (currentElement.Attribute("Supersedes") != null)
                        {
                            SupersedesOriginalUpdate = bool.Parse(currentElement.Attribute("Supersedes").Value);
                        }
                        if (currentElement.Attribute("RecreateAssignments") != null)
                        {
                            RecreateAssignments = bool.Parse(currentElement.Attribute("RecreateAssignments").Value);
                        }

                        break;
                    case "PublishNow":
                        PublishNow = bool.Parse(currentElement.Value);

                        break;
                    case "AdditionalArg":
                        AdditionalArg = currentElement.Value;

                        break;
                    case "CommandLineOverride":
                        CommandLineOverride = currentElement.Value;

                        break;
                    case "TransformFile":
                        TransformFile = currentElement.Value;
                        if (currentElement.Attribute("CabFile") != null)
                        {
                            // CabFile is read only as an attribute of TransformFile. This matches
                            // the writer, which emits it only inside a non-empty TransformFile.
                            CabTransformFile = currentElement.Attribute("CabFile").Value;
                        }
                        break;
                    case "RecommendedPreScriptPath":
                        RecommendedPreScriptPath = currentElement.Value;
                        // A path element marks the script as accepted. A Declined element later in
                        // the document turns it back off, and the writer never emits both.
                        IsRecommendedPreScriptAccepted = true;

                        break;
                    case "RecommendedPreScriptAbortOnFail":
                        // The XML name says AbortOnFail but the value feeds the SkipOnBadExit
                        // property. The writer uses the same pairing, so the value survives a
                        // round trip unchanged.
                        RecommendedPreScriptSkipOnBadExit = bool.Parse(currentElement.Value);

                        break;
                    case "RecommendedPreScriptArgument":
                        RecommendedPreScriptArgument = currentElement.Value;

                        break;
                    case "RecommendedPreScriptDeclined":
                        // The Declined marker clears the flag but leaves any path already read.
                        // HasScript and GetCustomUpdateReasons then ignore the path, while
                        // GetScriptName still returns it.
                        IsRecommendedPreScriptAccepted = false;

                        break;
                    case "RecommendedPostScriptPath":
                        RecommendedPostScriptPath = currentElement.Value;
                        IsRecommendedPostScriptAccepted = true;

                        break;
                    case "RecommendedPostScriptArgument":
                        RecommendedPostScriptArgument = currentElement.Value;

                        break;
                    case "RecommendedPostScriptDeclined":
                        IsRecommendedPostScriptAccepted = false;

                        break;
                    case "RequiredPreScriptPath":
                        RequiredPreScriptPath = currentElement.Value;

                        break;
                    case "RequiredPreScriptAbortOnFail":
                        // Uses the same AbortOnFail-to-SkipOnBadExit pairing as the recommended
                        // pre-script, matching the writer.
                        RequiredPreScriptSkipOnBadExit = bool.Parse(currentElement.Value);

                        break;
                    case "RequiredPreScriptArgument":
                        RequiredPreScriptArgument = currentElement.Value;

                        break;
                    case "RequiredPostScriptPath":
                        RequiredPostScriptPath = currentElement.Value;

                        break;
                    case "SkipMsiCodeValidation":
                        SkipMsiCodeValidation = true;

                        break;
                    case "RequiredPostScriptArgument":
                        RequiredPostScriptArgument = currentElement.Value;

                        break;
                    case "SkipRegistryKeyValidation":
                        SkipRegistryKeyValidation = true;

                        break;
                    case "AdditionalFiles":
                        // GetAdditionalFileSystemItems returns a List<string> typed as object, so
                        // the cast succeeds. Every child element is taken, whatever its name.
                        AdditionalFiles.AddRange((IEnumerable<string>)GetAdditionalFileSystemItems(currentElement));

                        break;
                    case "AdditionalFolders":
                        AdditionalFolders.AddRange((IEnumerable<string>)GetAdditionalFileSystemItems(currentElement));

                        break;
                    case "AdditionalDownloadHeaders":
                        // Replaces the whole dictionary, so a repeated AdditionalDownloadHeaders
                        // element keeps only the headers of the last one.
                        AdditionalDownloadHeaders = GetAdditionalDownloadHeaders(currentElement);

                        break;
                    case "MaxRuntime":
                        // No clamping here, unlike AppRetentionRange and SccmAppUpgradeDelay.
                        // int.Parse throws on empty or non-numeric text, which stops the load.
                        MaxRuntime = int.Parse(currentElement.Value);

                        break;
                    case "EstimatedRuntime":
                        EstimatedRuntime = int.Parse(currentElement.Value);

                        break;
                    case "AllowUserInteraction":
                        ConfigMgrAllowUserInteraction = Convert.ToBoolean(currentElement.Value);

                        break;
                    case "InstallationBehavior":
                        // Stored exactly as read. Only FromSCCMProduct ties a User value to the
                        // logon requirement and user interaction.
                        AppInstallBehavior = (ScriptRunnerEnums.InstallationBehavior)Enum.Parse(typeof(ScriptRunnerEnums.InstallationBehavior), currentElement.Value);

                        break;
                    case "LogonRequirement":
                        ConfigMgrAppLogonRequirement = (Enums.LogonRequirement)Enum.Parse(typeof(Enums.LogonRequirement), currentElement.Value);

                        break;
                    case "ProgramVisibility":
                        ConfigMgrAppProgramVisibility = (Enums.ProgramVisibility)Enum.Parse(typeof(Enums.ProgramVisibility), currentElement.Value);

                        break;
                    case "RestartBehavior":
                        ConfigMgrAppRestartBehavior = (Enums.RestartBehavior)Enum.Parse(typeof(Enums.RestartBehavior), currentElement.Value);

                        break;
                    case "SetInstallBehavior":
                        SetInstallBehavior = bool.Parse(currentElement.Value);

                        break;
                    case "UseUninstallString":
                        UseUninstallString = true;

                        break;
                    case "CustomName":
                        CustomName = currentElement.Value;

                        break;
                    case "ConfigurationName":
                        ConfigurationName = currentElement.Value;
                        break;
                    case "SccmFolder":
                        SccmFolder = currentElement.Value;
                        break;
                    case "EnforceIntuneAssignments":
                        EnforceIntuneAssignments = true;
                        break;
                    case "SccmAppUpdateMode":
                        SccmAppUpdateMode = (Enums.UpdateMode)Enum.Parse(typeof(Enums.UpdateMode), currentElement.Value);
                        break;
                    case "EnableSccmAppRetention":
                        // Convert.ToBoolean turns the text into true or false, so after a
                        // successful read the nullable property is no longer null.
                        EnableSccmAppRetention = Convert.ToBoolean(currentElement.Value);
                        break;
                    case "AppRetentionRange":
                        // The retention range is clamped to 0 to 10 on read. For example, 15
                        // becomes 10 and -3 becomes 0. A non-numeric value still throws from
                        // int.Parse.
                        SccmAppRetentionRange = Math.Min(10, Math.Max(0, int.Parse(currentElement.Value)));
                        break;
                    case "RemoveAdminCategoriesFromRetainedApps":
                        SccmAppRetentionRemoveAdminCategories = Convert.ToBoolean(currentElement.Value);
                        break;
                    case "AppRetentionDeleteDeployments":
                        SccmAppRetentionDeleteDeployments = Convert.ToBoolean(currentElement.Value);
                        break;
                    case "SccmAppUpgradeDelay":
                        // The upgrade delay is clamped to 0 to 32 on read. For example, 40 becomes
                        // 32.
                        SccmAppUpgradeDelay = Math.Min(32, Math.Max(0, int.Parse(currentElement.Value)));
                        break;
                    case "SccmAdminCategories":
                        // These lists are cleared before filling, so a repeated element replaces
                        // the earlier one. The Intune lists above append instead.
                        SccmAdminCategories.Clear();
                        SccmAdminCategories.AddRange((IEnumerable<string>)GetSccmCategories(currentElement));
                        break;
                    case "SccmUserCategories":
                        SccmUserCategories.Clear();
                        SccmUserCategories.AddRange((IEnumerable<string>)GetSccmCategories(currentElement));
                        break;
                    case "SccmEnforceRoleScopeTags":
                        SccmEnforceRoleScopeTags = Convert.ToBoolean(currentElement.Value);
                        break;
                    case "SccmRoleScopeTagIDs":
                        SccmAppRoleScopeTagIds.Clear();
                        // Uses GetRoleScopeTagIDs, so the SCCM list reads the same RoleScopeTagId
                        // children as the Intune list. Clearing first makes the last element win.
                        SccmAppRoleScopeTagIds.AddRange(GetRoleScopeTagIDs(currentElement));
                        break;
                    case "IntuneNamingConvention":
                        // Setting IntuneNamingConvention also changes
                        // InheritIntuneNamingConvention. An explicit InheritIntuneNamingConvention
                        // element only wins if it comes after this one in the XML, which is the
                        // order the writer uses.
                        IntuneNamingConvention = currentElement.Value;
                        break;
                    case "InheritIntuneNamingConvention":
                        // bool.Parse accepts the "True" or "False" that the writer produces with
                        // bool.ToString.
                        InheritIntuneNamingConvention = bool.Parse(currentElement.Value);
                        break;                 
                    case "ApplicableArchitectures":
                        // Older single-purpose elements (Add32BitRequirement, OSRequirement and so
                        // on) and the newer ApplicableArchitectures block all write into the same
                        // object. Flags are OR-ed together, so several elements add up rather than
                        // replace each other.
                        ApplicableArchitectures ??= new ApplicableArchitectures();
                        // Unknown child names are ignored, and each known child only ORs a flag
                        // in. Example: SupportsX86 followed by SupportsX64 gives x86 | x64, and
                        // neither child can clear a flag that was set earlier.
                        foreach (var subNode in currentElement.Elements())
                        {
                            switch (subNode.Name.LocalName)
                            {
                                case "SupportsX86":
                                    ApplicableArchitectures.SupportedArchitectures |= Enums.ApplicationRequirementArchitecture.x86;
                                    break;
                                case "SupportsX64":
                                    ApplicableArchitectures.SupportedArchitectures |= Enums.ApplicationRequirementArchitecture.x64;
                                    break;
                                case "SupportsArm64":
                                    ApplicableArchitectures.SupportedArchitectures |= Enums.ApplicationRequirementArchitecture.ARM64;
                                    break;
                                case "RequiresServerOS":
                                    ApplicableArchitectures.OSRequirement |= Enums.OSRequirement.Servers;
                                    break;
                                case "RequiresWorkstationOS":
                                    ApplicableArchitectures.OSRequirement |= Enums.OSRequirement.Workstations;
                                    break;
                            }
                        }
                        break;
                    case "OSRequirement":
                        ApplicableArchitectures ??= new ApplicableArchitectures();
                        // Unlike the flag elements, OSRequirement assigns the whole value. Any
                        // Requires* flags read earlier in the same document are replaced.
                        ApplicableArchitectures.OSRequirement = (Enums.OSRequirement)Enum.Parse(typeof(Enums.OSRequirement), currentElement.Value);
                        break;
                    case "Add32BitRequirement":
                        ApplicableArchitectures ??= new ApplicableArchitectures();
                        // Has the same effect as a SupportsX86 child inside
                        // ApplicableArchitectures. The next two cases mirror SupportsX64 and
                        // SupportsArm64.
                        ApplicableArchitectures.SupportedArchitectures |= Enums.ApplicationRequirementArchitecture.x86;
                        break;
                    case "Add64BitRequirement":
                        ApplicableArchitectures ??= new ApplicableArchitectures();
                        ApplicableArchitectures.SupportedArchitectures |= Enums.ApplicationRequirementArchitecture.x64;
                        break;
                    case "AddArm64Requirement":
                        ApplicableArchitectures ??= new ApplicableArchitectures();
                        ApplicableArchitectures.SupportedArchitectures |= Enums.ApplicationRequirementArchitecture.ARM64;
                        break;
                    case "RequirementArchitecture":
                        ApplicableArchitectures ??= new ApplicableArchitectures();
                        // RequirementArchitecture is assigned whole rather than OR-ed, so the last
                        // such element wins.
                        ApplicableArchitectures.RequirementArchitecture = (Enums.ApplicationRequirementArchitecture)Enum.Parse(typeof(Enums.ApplicationRequirementArchitecture), currentElement.Value);
                        break;
                    case "RegistryDetection":
                        // Appends. A malformed child is logged and skipped inside
                        // GetRegistryDetections.
                        RegKeyDetection.AddRange(GetRegistryDetections(currentElement));
                        break;
                }
            }
        }

        /// <summary>
        /// double.Parse uses the current culture, as does the ToString in DateToUnix, so a value
        /// written and read under the same culture comes back unchanged.
        /// </summary>
        public static DateTime DateFromUnix(string timestamp)
        {
            // The seconds are counted from the Unix epoch in UTC, and fractional seconds are
            // allowed because the value is parsed as a double. A non-numeric timestamp throws
            // FormatException.
            return new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(double.Parse(timestamp));
        }

        public static string DateToUnix(DateTime? date)
        {
            // Returns the whole and fractional seconds since 1970-01-01 as text. For example,
            // 1970-01-02 gives "86400". The argument must have a value, or .Value throws.
            return ((date.Value) - new DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds.ToString();
        }

        /// <summary>
        /// Returns a List&lt;string&gt; typed as object, which callers cast to
        /// IEnumerable&lt;string&gt;. Example: a File child "a" and a Folder child "b" give ["a",
        /// "b"], with each child contributing its full text content.
        /// </summary>
        private object GetAdditionalFileSystemItems(XElement xElement)
        {
            var items = new List<string>();

            try
            {
                foreach (var item in xElement.Elements())
                {
                    if (item != null)
                    {
                        items.Add(item.Value);
                    }
                }
            }
            catch (Exception e)
            {
                // If an exception occurs during the loop, it is logged and the items gathered so
                // far are still returned.
                ModelsLog.Exception?.Invoke("while setting Settings from XML", e);
            }

            return items;
        }
        /// <summary>
        /// Example: given two Header children with Name "Accept", the first value is kept, while
        /// the second Add throws and is logged and skipped. Children with other names are ignored.
        /// </summary>
        public static Dictionary<string, string> GetAdditionalDownloadHeaders(XElement currentElement)
        {
            var headerList = new Dictionary<string, string>() { };

            foreach (var headerElement in currentElement.Elements())
            {
                try
                {
                    // Name is compared with an XName built from the plain string, so only a Header
                    // without a namespace matches.
                    if (headerElement.Name == "Header")
                    {
                        // A header element missing Name or Value, or one with a duplicate name, is
                        // logged and skipped. Dictionary.Add throws on duplicates.
                        headerList.Add(headerElement.Attribute("Name").Value, headerElement.Attribute("Value").Value);
                    }
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while parsing additional headers from XML", e);
                }
            }
            return headerList;
        }

        /// <summary>
        /// Reads direct IntuneAssignment children in document order. Other names are ignored
        /// without a log message.
        /// </summary>
        public static List<MobileAppAssignment> GetIntuneAssignments(XElement currentElement)
        {
            var assignments = new List<MobileAppAssignment>();

            foreach (var assignmentelement in currentElement.Elements())
            {
                if (assignmentelement.Name == "IntuneAssignment")
                {
                    // A malformed assignment is logged and skipped, so the other assignments still
                    // load.
                    try
                    {
                        assignments.Add(GetIntuneAssignment(assignmentelement));
                    }
                    catch (Exception e)
                    {
                        ModelsLog.Error?.Invoke($"An error occurred while reading an IntuneAssignment node: {e.Message}");
                    }
                }
            }
            return assignments;
        }

        /// <summary>
        /// Reverses ConfigureLogging while logging is on: the five fields map back to
        /// LoggingOptions, with FailedInstallLogFolder going to FailedInstallationsLogsFolder.
        /// </summary>
        public LoggingOptions GetLoggingOptions()
        {
            var loggingOptions = new LoggingOptions();

            // When logging is disabled, a default LoggingOptions is returned instead of the stored
            // folders.
            if (EnableLogging)
            {
                loggingOptions = new LoggingOptions
                {
                    EnableLogging = this.EnableLogging,
                    FailedInstallationsLogsFolder = this.FailedInstallLogFolder,
                    LoggingFolder = this.LoggingFolder,
                    PrefixInstallLog = this.PrefixInstallLog,
                    VerboseLogging = this.VerboseLogging
                };
            }

            return loggingOptions;
        }

        private PublishingOptions GetPublishingOptions(XElement currentElement)
        {
            var publishingOptions = new PublishingOptions();
            // Records which profile-specific settings appeared in the XML. The set ignores case,
            // while the switch below matches element names case-sensitively.
            var configuredUpdateOnlySettings = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Application- and update-specific settings that are not present in the XML fall back to the
            // combined CopyAssignments, CopyRequirements, DeleteAssignments and UpdateAppDependencies values.
            if (currentElement.HasElements)
            {
                foreach (var publishingOption in currentElement.Elements())
                {
                    // Self-closing or empty elements are skipped, so they neither set a value nor
                    // count as configured. The matching profile-specific setting then falls back
                    // to the combined value.
                    if (publishingOption.IsEmpty)
                    {
                        continue;
                    }

                    switch (publishingOption.Name.LocalName)
                    {
                        case "AllowAvailableUninstall":
                            // Convert.ToBoolean throws on text other than true or false. The
                            // exception is not caught in this method, so it propagates to the XML
                            // load.
                            publishingOptions.AllowAvailableUninstall = Convert.ToBoolean(publishingOption.Value);
                            break;

                        case "UpdateEspAssociation":
                            publishingOptions.UpdateEspAssociation = Convert.ToBoolean(publishingOption.Value);
                            break;

                        case "CopyAssignments":
                            // The combined values read in these cases are copied into the
                            // profile-specific settings only in the fallback pass after the loop.
                            publishingOptions.CopyAssignments = Convert.ToBoolean(publishingOption.Value);
                            break;

                        case "CopyRequirements":
                            publishingOptions.CopyRequirements = Convert.ToBoolean(publishingOption.Value);
                            break;

                        case "DeleteAssignments":
                            publishingOptions.DeleteAssignments = Convert.ToBoolean(publishingOption.Value);
                            break;

                        case "UpdateAppDependencies":
                            publishingOptions.UpdateAppDependencies = Convert.ToBoolean(publishingOption.Value);
                            break;

                        case "CopyAssignmentsApplications":
                            publishingOptions.CopyAssignmentsApplications = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            // Every profile-specific setting read from the XML is recorded here,
                            // so the fallback pass below can tell "explicitly false" apart from
                            // "absent". Without this record an explicit false would be overwritten
                            // by the combined value.
                            break;

                        case "CopyAssignmentsUpdates":
                            publishingOptions.CopyAssignmentsUpdates = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "CopyRequirementsApplications":
                            publishingOptions.CopyRequirementsApplications = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "CopyRequirementsUpdates":
                            publishingOptions.CopyRequirementsUpdates = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "DeleteAssignmentsApplications":
                            publishingOptions.DeleteAssignmentsApplications = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "DeleteAssignmentsUpdates":
                            publishingOptions.DeleteAssignmentsUpdates = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "CopyDependenciesApplications":
                            publishingOptions.CopyDependenciesApplications = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "CopyDependenciesUpdates":
                            publishingOptions.CopyDependenciesUpdates = Convert.ToBoolean(publishingOption.Value);
                            configuredUpdateOnlySettings.Add(publishingOption.Name.LocalName);
                            break;

                        case "DeleteApps":
                            publishingOptions.DeleteApplications = Convert.ToBoolean(publishingOption.Value);
                            // RetainApps is read only when DeleteApps is true. This matches the
                            // writer, which writes the attribute only in that case.
                            if (publishingOptions.DeleteApplications && publishingOption.HasAttributes && publishingOption.Attribute("RetainApps") != null)
                            {
                                // The retention range is taken unclamped, unlike AppRetentionRange
                                // in the main reader.
                                publishingOptions.ApplicationRetentionRange = int.Parse(publishingOption.Attribute("RetainApps").Value);
                            }
                            break;

                        case "DeleteUpdates":
                            publishingOptions.DeleteUpdates = Convert.ToBoolean(publishingOption.Value);
                            if (publishingOptions.DeleteUpdates && publishingOption.HasAttributes && publishingOption.Attribute("RetainUpdates") != null)
                            {
                                publishingOptions.UpdateRetentionRange = int.Parse(publishingOption.Attribute("RetainUpdates").Value);
                            }
                            break;

                        case "Win32MaxRuntime":
                            // Convert.ToInt32 throws on empty or non-numeric text, which also
                            // stops the load.
                            publishingOptions.MaxRunTime = Convert.ToInt32(publishingOption.Value);
                            break;

                        case "DelayApps":
                            publishingOptions.DelayApplications = Convert.ToBoolean(publishingOption.Value);
                            // DelayApps and DelayUpdates both use the DelayDays attribute name,
                            // and each reads it only when its own flag is true.
                            if (publishingOptions.DelayApplications && publishingOption.HasAttributes && publishingOption.Attribute("DelayDays") != null)
                            {
                                publishingOptions.ApplicationDelayRange = int.Parse(publishingOption.Attribute("DelayDays").Value);
                            }
                            break;

                        case "DelayUpdates":
                            publishingOptions.DelayUpdates = Convert.ToBoolean(publishingOption.Value);
                            if (publishingOptions.DelayUpdates && publishingOption.HasAttributes && publishingOption.Attribute("DelayDays") != null)
                            {
                                publishingOptions.UpdateDelayRange = int.Parse(publishingOption.Attribute("DelayDays").Value);
                            }
                            break;
                    }
                }
            }

            // Fallback pass: each application or update setting that was not present in the XML
            // takes the value of its combined setting. For example, CopyAssignments=true with only
            // CopyAssignmentsUpdates=false gives Applications=true and Updates=false. This must
            // run after the loop so the combined values have already been read, whatever their
            // order in the XML.
            if (!configuredUpdateOnlySettings.Contains("CopyAssignmentsApplications"))
            {
                publishingOptions.CopyAssignmentsApplications = publishingOptions.CopyAssignments;
            }
            if (!configuredUpdateOnlySettings.Contains("CopyAssignmentsUpdates"))
            {
                publishingOptions.CopyAssignmentsUpdates = publishingOptions.CopyAssignments;
            }
            if (!configuredUpdateOnlySettings.Contains("CopyRequirementsApplications"))
            {
                publishingOptions.CopyRequirementsApplications = publishingOptions.CopyRequirements;
            }
            if (!configuredUpdateOnlySettings.Contains("CopyRequirementsUpdates"))
            {
                publishingOptions.CopyRequirementsUpdates = publishingOptions.CopyRequirements;
            }
            if (!configuredUpdateOnlySettings.Contains("DeleteAssignmentsApplications"))
            {
                publishingOptions.DeleteAssignmentsApplications = publishingOptions.DeleteAssignments;
            }
            if (!configuredUpdateOnlySettings.Contains("DeleteAssignmentsUpdates"))
            {
                publishingOptions.DeleteAssignmentsUpdates = publishingOptions.DeleteAssignments;
            }
            if (!configuredUpdateOnlySettings.Contains("CopyDependenciesApplications"))
            {
                // The dependency pair falls back to UpdateAppDependencies, whose name does not
                // follow the pattern of the other three pairs.
                publishingOptions.CopyDependenciesApplications = publishingOptions.UpdateAppDependencies;
            }
            if (!configuredUpdateOnlySettings.Contains("CopyDependenciesUpdates"))
            {
                publishingOptions.CopyDependenciesUpdates = publishingOptions.UpdateAppDependencies;
            }

            return publishingOptions;
        }

        /// <summary>
        /// Only CategoryId children count. WriteCategories writes the same shape, and
        /// GetSccmCategories repeats this logic for the ConfigMgr lists.
        /// </summary>
        public static List<string> GetCategories(XElement currentElement)
        {
            var idList = new List<string>();

            foreach (var categoryIdElement in currentElement.Elements())
            {
                try
                {
                    if (categoryIdElement.Name == "CategoryId")
                    {
                        idList.Add(categoryIdElement.Value);
                    }
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while getting Categories from xml settings file", e);
                }
            }

            return idList;
        }

        /// <summary>
        /// Gets the name of the script.
        /// </summary>
        /// <param name="position">The position.</param>
        /// <returns></returns>
        public string GetScriptName(Enums.PrePostScriptType position)
        {
            // Maps each script slot to the property that holds its command or path. The
            // recommended paths are returned even when declined, because no acceptance flag is
            // checked. An unlisted enum value gives an empty string.
            switch (position)
            {
                case Enums.PrePostScriptType.PreCommand:
                    return PreCommand;

                case Enums.PrePostScriptType.PostCommand:
                    return PostCommand;

                case Enums.PrePostScriptType.PreCommandUninstall:
                    return PreCommandUninstall;

                case Enums.PrePostScriptType.PostCommandUninstall:
                    return PostCommandUninstall;

                case Enums.PrePostScriptType.RecommendedPreCommand:
                    return RecommendedPreScriptPath;

                case Enums.PrePostScriptType.RecommendedPostCommand:
                    return RecommendedPostScriptPath;

                case Enums.PrePostScriptType.RequiredPreCommand:
                    return RequiredPreScriptPath;

                case Enums.PrePostScriptType.RequiredPostCommand:
                    return RequiredPostScriptPath;

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Determines whether this instance has script.
        /// </summary>
        /// <returns></returns>
        public bool HasScript()
        {
            // A recommended script counts only when it is accepted and has a path. The other
            // scripts count when their path or command is non-empty.
            if (string.IsNullOrEmpty(PreCommand) && string.IsNullOrEmpty(PreCommandUninstall) && string.IsNullOrEmpty(PostCommand) && string.IsNullOrEmpty(PostCommandUninstall) &&
                (!IsRecommendedPreScriptAccepted || string.IsNullOrEmpty(RecommendedPreScriptPath)) &&
                (!IsRecommendedPostScriptAccepted || string.IsNullOrEmpty(RecommendedPostScriptPath)) &&
                string.IsNullOrEmpty(RequiredPostScriptPath) && string.IsNullOrEmpty(RequiredPreScriptPath))
            {
                // Reached only when every slot is empty, as in a new pattern, or when the only
                // recommended scripts with paths are declined.
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Writes the wrapper element even for an empty list; the pattern writer calls this only
        /// when the list has entries. GetAppEspIDs reads the EspId children back.
        /// </summary>
        public static void WriteEspIDs(XmlWriter writer, string elementName, List<string> intuneAppEspIDs)
        {
            writer.WriteStartElement(elementName);

            foreach (var espId in intuneAppEspIDs)
            {
                writer.WriteElementString("EspId", espId);
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Only EspId children are taken, in document order, and duplicates are kept.
        /// </summary>
        public static IEnumerable<String> GetAppEspIDs(XElement currentElement)
        {
            var espIDList = new List<string>();

            foreach (var espElement in currentElement.Elements())
            {
                try
                {
                    if (espElement.Name == "EspId")
                    {
                        espIDList.Add(espElement.Value);
                    }
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while getting Esp IDs from xml settings file", e);
                }
            }

            return espIDList;
        }

        /// <summary>
        /// Shared by the SCCM and Intune lists. Values are written unfiltered, so a "0" or
        /// "SMS00UNA" entry is saved whenever another id in the list makes the caller write it.
        /// </summary>
        public static void WriteRoleScopeTagIDs(XmlWriter writer, string elementName, ICollection<string> roleScopeTagIds)
        {
            writer.WriteStartElement(elementName);

            foreach (var roleScopeTagId in roleScopeTagIds)
            {
                writer.WriteElementString("RoleScopeTagId", roleScopeTagId);
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Only RoleScopeTagId children are taken. Duplicates and empty values are kept.
        /// </summary>
        public static IEnumerable<String> GetRoleScopeTagIDs(XElement currentElement)
        {
            var roleScopeIDList = new List<string>();

            foreach (var roleScopeElement in currentElement.Elements())
            {
                try
                {
                    if (roleScopeElement.Name == "RoleScopeTagId")
                    {
                        roleScopeIDList.Add(roleScopeElement.Value);
                    }
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while getting Role Scope Tag IDs from xml settings file", e);
                }
            }

            return roleScopeIDList;
        }
        /// <summary>
        /// Enabled is written as "True" or "False". Each group becomes a DistributionPointGroup
        /// element with GroupName and GroupId attributes, which is the shape
        /// GetContentDistributionOverride reads.
        /// </summary>
        public static void WriteContentDistributionOverride(XmlWriter writer, ConfigMgrDistributionOverride value)
        {
            if (value is null)
            {
                return;
            }

            writer.WriteStartElement("ContentDistributionOverride");
            writer.WriteAttributeString("Enabled", value.Enabled.ToString());

            foreach (var group in value.DistributionPointGroups)
            {
                writer.WriteStartElement("DistributionPointGroup");
                writer.WriteAttributeString("GroupName", group.Name);
                writer.WriteAttributeString("GroupId", group.GroupId);
                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }

        public static ConfigMgrDistributionOverride GetContentDistributionOverride(XElement currentElement)
        {
            // A missing or unparsable Enabled attribute counts as enabled.
            var enabled = !bool.TryParse(currentElement.Attribute("Enabled")?.Value, out var parsedEnabled) || parsedEnabled;
            var distributionOverride = new ConfigMgrDistributionOverride
            {
                Enabled = enabled
            };

            // Only DistributionPointGroup children are read, in document order; other children are
            // ignored.
            foreach (var groupElement in currentElement.Elements("DistributionPointGroup"))
            {
                try
                {
                    // A missing GroupName or GroupId becomes an empty string, so the group is
                    // still added instead of being skipped.
                    var name = groupElement.Attribute("GroupName")?.Value ?? string.Empty;
                    var groupId = groupElement.Attribute("GroupId")?.Value ?? string.Empty;

                    distributionOverride.DistributionPointGroups.Add(new SmsDistributionPointGroup(name, groupId));
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while getting ContentDistributionOverride distribution point groups from xml settings file", e);
                }
            }

            return distributionOverride;
        }

        /// <summary>
        /// Intent is required: a missing attribute or unknown name throws, and GetIntuneAssignments
        /// catches the exception and skips this assignment. Target and Settings are optional, and a
        /// repeated one overwrites the earlier one.
        /// </summary>
        private static MobileAppAssignment GetIntuneAssignment(XElement assignmentElement)
        {
            var assignment = new MobileAppAssignment();
            assignment.intent = (MobileAppAssignment.installIntent)Enum.Parse(typeof(MobileAppAssignment.installIntent), assignmentElement.Attribute("Intent").Value);

            foreach (var subElement in assignmentElement.Elements())
            {
                switch (subElement.Name.LocalName)
                {
                    case "Target":
                        assignment.target = GetAssignmentTarget(subElement);
                        break;

                    case "Settings":
                        assignment.settings = GetAssignmentSettings(subElement);
                        break;
                }
            }
            return assignment;
        }

        private static deviceAndAppManagementAssignmentTarget GetAssignmentTarget(XElement targetElement)
        {
            var target = new deviceAndAppManagementAssignmentTarget();
            target.TargetType = (deviceAndAppManagementAssignmentTarget.GroupType)Enum.Parse(typeof(deviceAndAppManagementAssignmentTarget.GroupType), targetElement.Attribute("Type").Value);
            // Accepts the legacy misspelled group type stored in older files and maps it to the
            // correctly spelled value. A zero type is treated as an included group.
            if (target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcluedGroup)
            {
                target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup;
            }
            else if (target.TargetType == 0)
            {
                target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup;
            }
            // GroupId may be absent, in which case it stays null. This matches the writer, which
            // omits the attribute for a null id.
            target.groupId = targetElement.Attribute("GroupId")?.Value;
            // Without a FilterType attribute, both filter fields keep their defaults.
            if (targetElement.Attribute("FilterType") != null)
            {
                target.deviceAndAppManagementAssignmentFilterType = (deviceAndAppManagementAssignmentTarget.FilterType)Enum.Parse(typeof(deviceAndAppManagementAssignmentTarget.FilterType), targetElement.Attribute("FilterType").Value);
                if (target.deviceAndAppManagementAssignmentFilterType != 0)
                {
                    // FilterId is required once the filter type is non-zero. A missing attribute
                    // throws, and the caller skips the whole assignment.
                    target.deviceAndAppManagementAssignmentFilterId = targetElement.Attribute("FilterId").Value;
                }
            }

            return target;
        }

        private static mobileAppAssignmentSettings GetAssignmentSettings(XElement settingsElement)
        {
            var settings = new mobileAppAssignmentSettings();
            // Notifications is required, so a missing attribute fails the assignment.
            // DeliveryOptimizationPriority is optional, even though the writer emits it every time
            // it writes Settings.
            settings.notifications = (mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification)Enum.Parse(typeof(mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification), settingsElement.Attribute("Notifications").Value);
            if (settingsElement.Attribute("DeliveryOptimizationPriority") != null)
            {
                settings.deliveryOptimizationPriority = (mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority)Enum.Parse(typeof(mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority), settingsElement.Attribute("DeliveryOptimizationPriority")?.Value);
            }

            foreach (var subElement in settingsElement.Elements())
            {
                switch (subElement.Name.LocalName)
                {
                    case "RestartSettings":
                        // A missing or invalid GracePeriod, Countdown or Snooze is swallowed. If
                        // GracePeriod fails, restartSettings stays null. If a later attribute
                        // fails, the already created settings keep what was parsed so far.
                        try
                        {
                            int gracePeriod = int.Parse(subElement.Attribute("GracePeriod").Value);

                            settings.restartSettings = new mobileAppAssignmentSettingsRestartSettings();
                            settings.restartSettings.gracePeriodInMinutes = gracePeriod;

                            if (subElement.Attribute("Countdown") != null)
                            {
                                settings.restartSettings.countdownDisplayBeforeRestartInMinutes = int.Parse(subElement.Attribute("Countdown").Value);
                            }

                            if (subElement.Attribute("Snooze") != null)
                            {
                                settings.restartSettings.restartNotificationSnoozeDurationInMinutes = int.Parse(subElement.Attribute("Snooze").Value);
                            }
                        }
                        catch
                        {
                        }

                        break;

                    case "InstallSettings":
                        // UseLocalTime is required. Unlike the other sub-settings this is not
                        // wrapped in a try block, so a missing attribute fails the whole
                        // assignment, which GetIntuneAssignments catches and logs.
                        var useLocalTime = bool.Parse(subElement.Attribute("UseLocalTime").Value);

                        settings.installTimeSettings = new mobileAppAssignmentSettingsInstallTimeSettings();
                        settings.installTimeSettings.useLocalTime = useLocalTime;

                        if (subElement.Attribute("StartDateOffset") != null)
                        {
                            settings.installTimeSettings.startDateOffset = Convert.ToInt32(subElement.Attribute("StartDateOffset").Value);
                        }

                        if (subElement.Attribute("StartTimeOffset") != null)
                        {
                            // Convert.ToDateTime parses with the current culture. The "u" text
                            // from the writer ends in Z, so it parses to the same instant, and
                            // ToUniversalTime turns it back into UTC.
                            settings.installTimeSettings.startTimeOffset = Convert.ToDateTime(subElement.Attribute("StartTimeOffset").Value).ToUniversalTime();
                        }

                        if (subElement.Attribute("DeadlineDateOffset") != null)
                        {
                            settings.installTimeSettings.deadlineDateOffset = Convert.ToInt32(subElement.Attribute("DeadlineDateOffset").Value);
                        }

                        if (subElement.Attribute("DeadlineTimeOffset") != null)
                        {
                            settings.installTimeSettings.deadlineTimeOffset = Convert.ToDateTime(subElement.Attribute("DeadlineTimeOffset").Value).ToUniversalTime();
                        }

                        // now is read once, so that the start and deadline checks below measure
                        // from the same moment.
                        var now = DateTime.Now;

                        try
                        {
                            if (subElement.Attribute("StartDate") != null)
                            {
                                settings.installTimeSettings.startDateTime = Convert.ToDateTime(subElement.Attribute("StartDate").Value).ToUniversalTime();

                                // An absolute start date in the future is turned into offsets
                                // relative to now, for example a start ten and a half days ahead
                                // gives startDateOffset 10. A date in the past keeps any offsets
                                // read above.
                                if (DateTime.Compare(settings.installTimeSettings.startDateTime.Value, now) > 0)
                                {
                                    settings.installTimeSettings.startDateOffset = (int)settings.installTimeSettings.startDateTime.Value.Subtract(now).TotalDays;
                                    // The time offset receives the full absolute UTC date and
                                    // time, replacing any StartTimeOffset attribute read above.
                                    settings.installTimeSettings.startTimeOffset = settings.installTimeSettings.startDateTime.Value;
                                }
                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            if (subElement.Attribute("Deadline") != null)
                            {
                                settings.installTimeSettings.deadlineDateTime = Convert.ToDateTime(subElement.Attribute("Deadline").Value).ToUniversalTime();

                                // Same conversion for the deadline. The cast truncates, so 2.9
                                // days gives 2.
                                if (DateTime.Compare(settings.installTimeSettings.deadlineDateTime.Value, now) > 0)
                                {
                                    settings.installTimeSettings.deadlineDateOffset = (int)settings.installTimeSettings.deadlineDateTime.Value.Subtract(now).TotalDays;
                                    settings.installTimeSettings.deadlineTimeOffset = settings.installTimeSettings.deadlineDateTime.Value;
                                }
                            }
                        }
                        catch
                        {
                        }

                        break;
                }
            }

            return settings;
        }

        public static List<RegistryDetection> GetRegistryDetections(XElement currentElement)
        {
            var actions = new List<RegistryDetection>();

            foreach (var regKeyElement in currentElement.Elements())
            {
                try
                {
                    RegistryDetection action = null;
                    switch (regKeyElement.Name.LocalName)
                    {
                        case "Registry":

                            // Key, Value, WOW6432Node, Type and Operator are all required. A
                            // missing one throws NullReferenceException inside the try, so that
                            // entry is logged and skipped while the rest load.
                            var regkey = regKeyElement.Attribute("Key").Value;
                            var value = regKeyElement.Attribute("Value").Value;
                            var state = regKeyElement.Value;
                            // bool.Parse accepts "true" or "false" in any case. Other text throws,
                            // and the entry is skipped.
                            var wow6432Value = bool.Parse(regKeyElement.Attribute("WOW6432Node").Value);
                            var type = regKeyElement.Attribute("Type").Value;
                            var regOperator = regKeyElement.Attribute("Operator").Value;
                            action = new RegistryDetection(regkey, value, state, wow6432Value, type, regOperator);

                            // The attributes are written back with the values just read. The only
                            // visible change is the normalised lowercase WOW6432Node text, which
                            // updates the XElement in the caller's document.
                            regKeyElement.Attribute("Key").Value = regkey;
                            regKeyElement.Attribute("Value").Value = value;
                            regKeyElement.Value = state;
                            regKeyElement.Attribute("WOW6432Node").Value = wow6432Value.ToString().ToLower();
                            regKeyElement.Attribute("Type").Value = type;

                            break;

                        default:
                            {
                                ModelsLog.Warning?.Invoke($"Unknown action passed into GetRegKeyDetections: {regKeyElement.Name}");

                                break;
                            }
                    }
                    //adding a null action might break something
                    if (action != null)
                    {
                        actions.Add(action);
                    }
                }
                catch (Exception e)
                {
                    // One malformed entry is logged and skipped, and the rest of the list still
                    // loads.
                    ModelsLog.Exception?.Invoke("while setting Settings from XML", e);
                }
            }
            return actions;
        }
        
        public static List<SelfUpdaterAction> GetSelfUpdaterActions(XElement currentElement)
        {
            var actions = new List<SelfUpdaterAction>();

            foreach (var guardianElement in currentElement.Elements())
            {
                try
                {
                    SelfUpdaterAction action = null;

                    switch (guardianElement.Name.LocalName)
                    {
                        // Registry, Service and Task children become RegistryAction, ServiceAction
                        // and TaskAction. Any other name is logged as a warning and produces no
                        // action.
                        case "Registry":

                            var actionSwitch = guardianElement.Attribute("Action").Value;
                            var regkey = guardianElement.Attribute("Key").Value;
                            var value = guardianElement.Attribute("Value").Value;
                            var state = guardianElement.Value;
                            var wow6432Value = bool.Parse(guardianElement.Attribute("WOW6432Node").Value);
                            // Type is read only for Update actions. For other actions the
                            // attribute may be absent.
                            var type = guardianElement.Attribute("Action").Value == "Update" ? guardianElement.Attribute("Type").Value : string.Empty;
                            action = new RegistryAction(actionSwitch, regkey, value, state, wow6432Value, type);

                            // As in GetRegistryDetections, these write-backs change the caller's
                            // element only by lowercasing the WOW6432Node text.
                            guardianElement.Attribute("Action").Value = actionSwitch;
                            guardianElement.Attribute("Key").Value = regkey;
                            guardianElement.Attribute("Value").Value = value;
                            guardianElement.Value = state;
                            guardianElement.Attribute("WOW6432Node").Value = wow6432Value.ToString().ToLower();

                            break;

                        case "Service":

                            var serviceAction = guardianElement.Attribute("Action").Value;
                            var serviceName = guardianElement.Value;
                            // Services and tasks need only the Action attribute; the name is the
                            // element's text.
                            action = new ServiceAction(serviceAction, serviceName);

                            guardianElement.Attribute("Action").Value = serviceAction;
                            guardianElement.Value = serviceName;

                            break;

                        case "Task":

                            var taskAction = guardianElement.Attribute("Action").Value;
                            var taskName = guardianElement.Value;
                            action = new TaskAction(taskAction, taskName);

                            guardianElement.Attribute("Action").Value = taskAction;
                            guardianElement.Value = taskName;

                            break;

                        default:
                            {
                                ModelsLog.Warning?.Invoke($"Unknown Self-Updater action: {guardianElement.Name}");

                                break;
                            }
                    }
                    //adding a null action might break something
                    if (action != null)
                    {
                        actions.Add(action);
                    }
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while setting Settings from XML", e);
                }
            }
            return actions;
        }

        /// <summary>
        /// Same logic as GetCategories, but typed as object, so both callers cast the result. Each
        /// call returns a new list.
        /// </summary>
        private static object GetSccmCategories(XElement currentElement)
        {
            var idList = new List<string>();

            foreach (var categoryIdElement in currentElement.Elements())
            {
                try
                {
                    if (categoryIdElement.Name == "CategoryId")
                    {
                        idList.Add(categoryIdElement.Value);
                    }
                }
                catch (Exception e)
                {
                    ModelsLog.Exception?.Invoke("while getting ConfigMgr Categories from xml settings file", e);
                }
            }

            return idList;
        }

        public static BlockingProcessManagementPolicy GetBlockingProcessManagementPolicy(XElement currentElement, bool isVendor = false)
        {
            // Starts from a new default policy, so any value not reached before an exception keeps
            // its default.
            var policyObject = new BlockingProcessManagementPolicy();

            try
            {
                // A missing Policy attribute throws at once, and the default policy is returned.
                // Enum.Parse matches names case-sensitively.
                policyObject.Policy = (ScriptRunnerEnums.BlockingProcessMgmtPolicy)Enum.Parse(typeof(ScriptRunnerEnums.BlockingProcessMgmtPolicy), currentElement.Attribute("Policy").Value);
                if (currentElement.Attribute("PreventConflictingProcessRestart") != null)
                {
                    // PreventConflictingProcessRestart is always false for vendor policies,
                    // whatever the XML says.
                    policyObject.PreventConflictingProcessRestart = !isVendor && bool.Parse(currentElement.Attribute("PreventConflictingProcessRestart")?.Value);
                }

                if (policyObject.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
                {
                    // The NotificationPolicy child is required for this policy. If it is missing,
                    // ElementAtOrDefault returns null, and the resulting exception is caught
                    // below. The policy then keeps the values set so far.
                    var notificationNode = currentElement.Elements("NotificationPolicy").ElementAtOrDefault(0);

                    // Example: Policy="Notify" with no NotificationPolicy child returns a Notify
                    // policy whose notification settings are all defaults.
                    if (notificationNode.Attribute("Timeout") != null)
                    {
                        // Timeout and TimeOutUseMaxRuntime are each optional. The writer emits
                        // exactly one of them.
                        policyObject.NotificationPolicy.TimeOut = int.Parse(notificationNode.Attribute("Timeout")?.Value);
                    }

                    if (notificationNode.Attribute("TimeOutUseMaxRuntime") != null)
                    {
                        policyObject.NotificationPolicy.TimeOutUseMaxRuntime = bool.Parse(notificationNode.Attribute("TimeOutUseMaxRuntime")?.Value);
                    }

                    policyObject.NotificationPolicy.Policy = (ScriptRunnerEnums.NotificationPolicy)Enum.Parse(typeof(ScriptRunnerEnums.NotificationPolicy), notificationNode.Attribute("Policy").Value);
                    policyObject.NotificationPolicy.FocusAssistPolicy = (ScriptRunnerEnums.FocusAssistPolicy)Enum.Parse(typeof(ScriptRunnerEnums.FocusAssistPolicy), notificationNode.Attribute("FocusAssistPolicy").Value);

                    if (policyObject.NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                    {
                        var deferNode = notificationNode.Elements("DeferPolicy").ElementAtOrDefault(0);

                        // DefaultAction is optional here, even though the writer emits it for
                        // every AllowDefer policy.
                        if (deferNode.Attribute("DefaultAction") != null)
                        {
                            policyObject.NotificationPolicy.DeferPolicy.DefaultAction = (ScriptRunnerEnums.DeferPolicyDefaultAction)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicyDefaultAction), deferNode.Attribute("DefaultAction").Value);
                        }
                        policyObject.NotificationPolicy.DeferPolicy.Policy = (ScriptRunnerEnums.DeferPolicy)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicy), deferNode.Attribute("Policy").Value);

                        if (policyObject.NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Count)
                        {
                            // DeferCount is read only for Count and Deadline only for
                            // Deadline, as in the writer. The attribute name "DeadLine"
                            // is case-sensitive.
                            policyObject.NotificationPolicy.DeferPolicy.DeferCount = int.Parse(deferNode.Attribute("DeferCount").Value);
                        }

                        if (policyObject.NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Deadline)
                        {
                            policyObject.NotificationPolicy.DeferPolicy.Deadline = int.Parse(deferNode.Attribute("DeadLine").Value);
                        }
                    }
                }

            }
            catch (Exception e)
            {
                ModelsLog.Exception?.Invoke("while getting NotificationPolicy from xml settings file", e);
            }
            return policyObject;
        }

        public void WriteXmlFormattedPattern(XmlWriter writer, Enums.ProductType productType)
        {
            // Writes one SearchPattern element. Where reader cases overwrite one another, the
            // writer keeps the order the reader needs, such as IntuneNamingConvention before
            // InheritIntuneNamingConvention. productType selects the extra groups: one shared by
            // ConfigMgrApp, IntuneApp and IntuneUpdate, one only for ConfigMgrApp, and one for the
            // two Intune types.
            writer.WriteStartElement("SearchPattern");
            writer.WriteAttributeString("vendor", Vendor);
            writer.WriteAttributeString("product", Product);
            if (ProductId.HasValue)
            {
                // Guid's default ToString gives the hyphenated form that Guid.Parse accepts when
                // the pattern is read back.
                writer.WriteAttributeString("productId", ProductId.ToString());
            }
            if (CatalogProductId.HasValue)
            {
                writer.WriteAttributeString("catalogProductId", CatalogProductId.ToString());
            }
            if (ConfigId.HasValue)
            {
                writer.WriteAttributeString("configId", ConfigId.ToString());
            }
            if (VendorId.HasValue)
            {
                writer.WriteAttributeString("vendorId", VendorId.ToString());
            }
            if (IsResolvedSnapshot)
            {
                // The reader's bool.Parse accepts this lowercase literal. When the flag is false,
                // the attribute is absent and reads back as false.
                writer.WriteAttributeString("resolvedSnapshot", "true");
            }
            // Written only when true. A missing attribute reads back as false.
            if (ExcludedFromAutoEnroll)
            {
                writer.WriteAttributeString("excluded", ExcludedFromAutoEnroll.ToString().ToLower());
            }
            if (PauseTimestamp.HasValue)
            {
                // Only the timestamp is written. IsPaused and PauseExpired are computed from it
                // after reload.
                var nodeValue = DateToUnix(PauseTimestamp);
                writer.WriteElementString("IsPaused", nodeValue);
            }

            if (!string.IsNullOrEmpty(CustomName))
            {
                writer.WriteElementString("CustomName", CustomName);
            }

            if (!string.IsNullOrEmpty(ConfigurationName))
            {
                writer.WriteElementString("ConfigurationName", ConfigurationName);
            }

            // An excluded pattern keeps only its identity attributes, pause, CustomName and
            // ConfigurationName. All search and publish settings are left out, so reloading an
            // excluded pattern drops them.
            if (!ExcludedFromAutoEnroll)
            {
                // Include is always written for included patterns, even when empty. An empty
                // element read back leaves Include unchanged, because the setter ignores empty
                // values.
                writer.WriteElementString("Include", Include);

                if (!string.IsNullOrEmpty(SqlSearchInclude))
                {
                    writer.WriteElementString("SqlSearchInclude", SqlSearchInclude);
                }

                if (!string.IsNullOrEmpty(Exclude))
                {
                    writer.WriteElementString("Exclude", Exclude);
                }

                if (!string.IsNullOrEmpty(SqlSearchExclude))
                {
                    writer.WriteElementString("SqlSearchExclude", SqlSearchExclude);
                }

                if (SqlSearchTarget != ScriptRunnerEnums.SQLSearchTargets.TargetDefault)
                {
                    // Written by enum name, which the reader's case-sensitive Enum.Parse accepts.
                    writer.WriteElementString("SqlSearchTarget", SqlSearchTarget.ToString());
                }

                // "%" is the default match-all version filter and is not written. A reload then
                // restores the property default.
                if (!SqlSearchVersionInclude.Equals("%"))
                {
                    writer.WriteElementString("SqlSearchVersionInclude", SqlSearchVersionInclude.ToString());
                }

                foreach (var displayInfo in DisplayInfoCollection)
                {
                    if (!displayInfo.IsEmpty)
                    {
                        displayInfo.WriteXmlFormattedObject(writer);
                    }
                }

                // MetaData is written only for the WsusUpdate product type and only when it is true.
                if (productType == Enums.ProductType.WsusUpdate && MetaData)
                {
                    // ToLower gives "true", which bool.Parse accepts on read.
                    writer.WriteElementString("MetaData", MetaData.ToString().ToLower());
                }

                if (!string.IsNullOrEmpty(AdditionalArg))
                {
                    writer.WriteElementString("AdditionalArg", AdditionalArg);
                }

                if (!string.IsNullOrEmpty(CommandLineOverride))
                {
                    writer.WriteElementString("CommandLineOverride", CommandLineOverride);
                }

                // When the script is accepted but the path is empty, nothing is written for the
                // recommended pre-script, so the reload gives the default accepted flag and no
                // path.
                if (IsRecommendedPreScriptAccepted)
                {
                    if (!string.IsNullOrEmpty(RecommendedPreScriptPath))
                    {
                        writer.WriteElementString("RecommendedPreScriptPath", RecommendedPreScriptPath);
                        // Written under the AbortOnFail name to match the reader's pairing with
                        // SkipOnBadExit.
                        writer.WriteElementString("RecommendedPreScriptAbortOnFail", RecommendedPreScriptSkipOnBadExit.ToString().ToLower());

                        if (!string.IsNullOrEmpty(RecommendedPreScriptArgument))
                        {
                            writer.WriteElementString("RecommendedPreScriptArgument", RecommendedPreScriptArgument);
                        }
                    }
                }
                else
                {
                    // A declined recommended script is written as an empty marker element, even
                    // when no script path exists. On reload this forces the accepted flag to
                    // false.
                    writer.WriteStartElement("RecommendedPreScriptDeclined");
                    writer.WriteEndElement();
                }

                if (!string.IsNullOrEmpty(RequiredPreScriptPath))
                {
                    writer.WriteElementString("RequiredPreScriptPath", RequiredPreScriptPath);
                    // Written whenever a required path exists, even when it holds the default
                    // true.
                    writer.WriteElementString("RequiredPreScriptAbortOnFail", RequiredPreScriptSkipOnBadExit.ToString().ToLower());

                    if (!string.IsNullOrEmpty(RequiredPreScriptArgument))
                    {
                        writer.WriteElementString("RequiredPreScriptArgument", RequiredPreScriptArgument);
                    }
                }

                if (!string.IsNullOrEmpty(PreCommand))
                {
                    // WriteStartElement with WriteValue is used instead of WriteElementString, so
                    // that the optional attribute can be written before the text.
                    writer.WriteStartElement("PreCommand");
                    // The attribute is written only when true. A missing attribute on reload
                    // leaves the property at its default of false.
                    if (RunPreScriptBeforeSkipOrKill)
                    {
                        writer.WriteAttributeString("RunBeforeSkipOrKill", RunPreScriptBeforeSkipOrKill.ToString().ToLower());
                    }
                    writer.WriteValue(PreCommand);
                    writer.WriteEndElement();
                    // Written for every non-empty PreCommand, so AbortOnPreScriptFail persists
                    // only next to a pre-command.
                    writer.WriteElementString("AbortOnPreScriptFail", AbortOnPreScriptFail.ToString().ToLower());

                    if (!string.IsNullOrEmpty(PreCommandArgument))
                    {
                        writer.WriteElementString("PreCommandArg", PreCommandArgument);
                    }
                }

                if (!string.IsNullOrEmpty(PreCommandUninstall))
                {
                    writer.WriteStartElement("PreCommandUninstall");
                    if (RunPreScriptBeforeSkipOrKillUninstall)
                    {
                        writer.WriteAttributeString("RunBeforeSkipOrKillUninstall", RunPreScriptBeforeSkipOrKillUninstall.ToString().ToLower());
                    }
                    writer.WriteValue(PreCommandUninstall);
                    writer.WriteEndElement();
                    writer.WriteElementString("AbortOnPreScriptFailUninstall", AbortOnPreScriptFailUninstall.ToString().ToLower());

                    if (!string.IsNullOrEmpty(PreCommandArgumentUninstall))
                    {
                        writer.WriteElementString("PreCommandArgUninstall", PreCommandArgumentUninstall);
                    }
                }

                if (IsRecommendedPostScriptAccepted)
                {
                    if (!string.IsNullOrEmpty(RecommendedPostScriptPath))
                    {
                        writer.WriteElementString("RecommendedPostScriptPath", RecommendedPostScriptPath);

                        if (!string.IsNullOrEmpty(RecommendedPostScriptArgument))
                        {
                            writer.WriteElementString("RecommendedPostScriptArgument", RecommendedPostScriptArgument);
                        }
                    }
                }
                else
                {
                    writer.WriteStartElement("RecommendedPostScriptDeclined");
                    writer.WriteEndElement();
                }

                if (!string.IsNullOrEmpty(RequiredPostScriptPath))
                {
                    writer.WriteElementString("RequiredPostScriptPath", RequiredPostScriptPath);

                    if (!string.IsNullOrEmpty(RequiredPostScriptArgument))
                    {
                        writer.WriteElementString("RequiredPostScriptArgument", RequiredPostScriptArgument);
                    }
                }

                if (!string.IsNullOrEmpty(PostCommand))
                {
                    writer.WriteElementString("PostCommand", PostCommand);

                    if (!string.IsNullOrEmpty(PostCommandArgument))
                    {
                        writer.WriteElementString("PostCommandArg", PostCommandArgument);
                    }
                }

                if (!string.IsNullOrEmpty(PostCommandUninstall))
                {
                    writer.WriteElementString("PostCommandUninstall", PostCommandUninstall);

                    if (!string.IsNullOrEmpty(PostCommandArgumentUninstall))
                    {
                        writer.WriteElementString("PostCommandArgUninstall", PostCommandArgumentUninstall);
                    }
                }

                if (ReturnCodes.Count > 0)
                {
                    // SerializeReturnCodes also returns early for an empty list, so this check
                    // only avoids the call.
                    SerializeReturnCodes(writer, "ReturnCodes", ReturnCodes);
                }

                // Called for every included pattern. The method writes nothing for a None policy.
                WriteBlockingProcessManagementPolicy(writer, BlockingProcessManagementPolicy);

                if (!string.IsNullOrEmpty(SkipProcessList))
                {
                    writer.WriteElementString("SkipProcessList", SkipProcessList);
                }
                if (!string.IsNullOrEmpty(CustomizedSkipProcessList))
                {
                    writer.WriteElementString("CustomizedSkipProcessList", CustomizedSkipProcessList);
                }
                if (!string.IsNullOrEmpty(KillProcessList))
                {
                    writer.WriteElementString("KillProcessList", KillProcessList);
                }

                if (!string.IsNullOrEmpty(CustomizedKillProcessList))
                {
                    writer.WriteElementString("CustomizedKillProcessList", CustomizedKillProcessList);
                }
                
                if (!string.IsNullOrEmpty(ShortcutFileName))
                {
                    writer.WriteElementString("ShortcutFileName", ShortcutFileName);
                }

                if (SelfUpdaterActions.Count != 0)
                {
                    writer.WriteStartElement("Self-Updater");
                    foreach (var selfUpdaterAction in SelfUpdaterActions)
                    {
                        // Each action writes its own child element, which GetSelfUpdaterActions
                        // reads back by element name.
                        selfUpdaterAction.WriteXmlFormattedAction(writer);
                    }
                    writer.WriteEndElement();
                }

                // Only an explicit false is written. Null and true both write nothing, so on
                // reload true and null both come back as null.
                if (DisableSelfUpdaterOverride == false)
                {
                    writer.WriteElementString("IsDisableSelfUpdaterEnabled", "false");
                }

                // Publish Settings
                if (EnableLogging)
                {
                    writer.WriteStartElement("EnableLogging");
                    if (PrefixInstallLog)
                    {
                        writer.WriteAttributeString("prefixInstallLog", "true");
                    }
                    // The text is the literal "true", because this branch runs only when logging
                    // is enabled.
                    writer.WriteValue("true");
                    writer.WriteEndElement();

                    if (VerboseLogging)
                    {
                        writer.WriteElementString("VerboseLogging", "true");
                    }

                    // Written even when empty. An empty element reads back as an empty string,
                    // replacing the non-empty initializer value.
                    writer.WriteElementString("LoggingFolder", LoggingFolder);

                    if (!string.IsNullOrEmpty(LoggingSwitch))
                    {
                        writer.WriteElementString("LoggingSwitch", LoggingSwitch);
                    }

                    if (!string.IsNullOrEmpty(FailedInstallLogFolder))
                    {
                        writer.WriteElementString("FailedInstallLogFolder", FailedInstallLogFolder);
                    }
                }

                if (RepublishProduct)
                {
                    writer.WriteStartElement("RepublishRequested");
                    if (SupersedesOriginalUpdate)
                    {
                        writer.WriteAttributeString("Supersedes", SupersedesOriginalUpdate.ToString().ToLower());
                    }
                    if (RecreateAssignments)
                    {
                        writer.WriteAttributeString("RecreateAssignments", RecreateAssignments.ToString().ToLower());
                    }
                    // WriteValue on a bool writes lowercase "true", which bool.Parse accepts on
                    // reload.
                    writer.WriteValue(RepublishProduct);
                    writer.WriteEndElement();
                }

                if (PublishNow)
                {
                    writer.WriteElementString("PublishNow", "true");
                }

                if (!string.IsNullOrEmpty(TransformFile))
                {
                    writer.WriteStartElement("TransformFile");

                    if (!String.IsNullOrEmpty(CabTransformFile))
                    {
                        writer.WriteAttributeString("CabFile", CabTransformFile);
                    }

                    writer.WriteValue(TransformFile);
                    writer.WriteEndElement();
                }

                if (AdditionalFiles.Count > 0)
                {
                    writer.WriteStartElement("AdditionalFiles");

                    foreach (var fileItem in AdditionalFiles)
                    {
                        // Files are written as File children and folders as Folder children, but
                        // GetAdditionalFileSystemItems accepts any child name.
                        writer.WriteElementString("File", fileItem);
                    }

                    writer.WriteEndElement();
                }

                if (AdditionalFolders.Count > 0)
                {
                    writer.WriteStartElement("AdditionalFolders");

                    foreach (var folderItem in AdditionalFolders)
                    {
                        writer.WriteElementString("Folder", folderItem);
                    }

                    writer.WriteEndElement();
                }

                if (AdditionalDownloadHeaders.Any())
                {
                    writer.WriteStartElement("AdditionalDownloadHeaders");

                    foreach (var header in AdditionalDownloadHeaders)
                    {
                        writer.WriteStartElement("Header");
                        // Headers are written in the dictionary's enumeration order. The reader
                        // skips a duplicate name, which a dictionary cannot hold anyway.
                        writer.WriteAttributeString("Name", header.Key);
                        writer.WriteAttributeString("Value", header.Value);
                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                }

                //ConfigMgr Product
                if (productType == Enums.ProductType.ConfigMgrApp || productType == Enums.ProductType.IntuneApp || productType == Enums.ProductType.IntuneUpdate)
                {
                    if (RecreateDetectionScript)
                    {
                        writer.WriteElementString("RecreateDetectionScriptRequested", RecreateDetectionScript.ToString().ToLower());
                    }
                    // Called here for all three product types; the OS requirement flags inside are
                    // written only for ConfigMgrApp.
                    WriteApplicableArchitectures(writer, productType);

                    if (SkipRegistryKeyValidation)
                    {
                        // Empty text: the reader sets the flag from the element's presence.
                        writer.WriteElementString("SkipRegistryKeyValidation", string.Empty);
                    }

                    if (SkipMsiCodeValidation)
                    {
                        writer.WriteElementString("SkipMsiCodeValidation", string.Empty);
                    }

                    if (!string.IsNullOrEmpty(SilentUninstallArg))
                    {
                        writer.WriteElementString("SilentUninstallArg", SilentUninstallArg);
                    }

                    if (!string.IsNullOrEmpty(EnforcedUninstallArgument))
                    {
                        writer.WriteElementString("EnforcedUninstallArgument", EnforcedUninstallArgument);
                    }

                    if (UninstallUseMainFile)
                    {
                        writer.WriteElementString("UninstallUseMainFile", string.Empty);
                    }

                    if (UseUninstallString)
                    {
                        writer.WriteElementString("UseUninstallString", string.Empty);
                    }

                    if (RegKeyDetection.Any())
                    {
                        writer.WriteStartElement("RegistryDetection");

                        foreach (var registryDetection in RegKeyDetection)
                        {
                            registryDetection.WriteXmlFormattedAction(writer);
                        }
                        writer.WriteEndElement();
                    }

                    if (IsFeatured)
                    {
                        writer.WriteElementString("IsFeatured", IsFeatured.ToString().ToLower());
                    }

                    // InstallForSystem is the default and is not written. The same
                    // default-omission rule applies to EstimatedRuntime 5, MaxRuntime 120 and the
                    // ConfigMgr enums below.
                    if (AppInstallBehavior != ScriptRunnerEnums.InstallationBehavior.System)
                    {
                        writer.WriteElementString("InstallationBehavior", AppInstallBehavior.ToString());
                    }
                }

                //ConfigMgr specific
                if (productType == Enums.ProductType.ConfigMgrApp)
                {
                    if (EstimatedRuntime != 5)
                    {
                        writer.WriteElementString("EstimatedRuntime", EstimatedRuntime.ToString());
                    }

                    if (MaxRuntime != 120)
                    {
                        writer.WriteElementString("MaxRuntime", MaxRuntime.ToString());
                    }

                    if (ConfigMgrAllowUserInteraction)
                    {
                        writer.WriteElementString("AllowUserInteraction", ConfigMgrAllowUserInteraction.ToString().ToLower());
                    }

                    if (ConfigMgrAppLogonRequirement != Enums.LogonRequirement.LoggedOnOrOff)
                    {
                        writer.WriteElementString("LogonRequirement", ConfigMgrAppLogonRequirement.ToString());
                    }

                    if (ConfigMgrAppProgramVisibility != Enums.ProgramVisibility.Normal)
                    {
                        writer.WriteElementString("ProgramVisibility", ConfigMgrAppProgramVisibility.ToString());
                    }

                    if (ConfigMgrAppRestartBehavior != Enums.RestartBehavior.BasedOnExitCode)
                    {
                        writer.WriteElementString("RestartBehavior", ConfigMgrAppRestartBehavior.ToString());
                    }

                    if (SccmAppUpdateMode != Enums.UpdateMode.Update)
                    {
                        writer.WriteElementString("SccmAppUpdateMode", SccmAppUpdateMode.ToString());
                    }

                    if (SetInstallBehavior)
                    {
                        writer.WriteElementString("SetInstallBehavior", SetInstallBehavior.ToString().ToLower());
                    }

                    if (EnableSccmAppRetention == true)
                    {
                        writer.WriteElementString("EnableSccmAppRetention", EnableSccmAppRetention.ToString().ToLower());
                        // Retention settings are written only when retention is explicitly true. A
                        // null range is written as 0 and null flags as False, so after a reload
                        // they are no longer null.
                        writer.WriteElementString("AppRetentionRange", (SccmAppRetentionRange ?? 0).ToString());
                        // bool.ToString gives "True" or "False". The reader uses
                        // Convert.ToBoolean, which accepts either.
                        writer.WriteElementString("RemoveAdminCategoriesFromRetainedApps", (SccmAppRetentionRemoveAdminCategories ?? false).ToString());
                        writer.WriteElementString("AppRetentionDeleteDeployments", (SccmAppRetentionDeleteDeployments ?? false).ToString());
                    }

                    if (SccmAppUpgradeDelay is not null)
                    {
                        writer.WriteElementString("SccmAppUpgradeDelay", SccmAppUpgradeDelay.Value.ToString());
                    }

                    if (SccmAdminCategories.Count > 0)
                    {
                        writer.WriteStartElement("SccmAdminCategories");
                        foreach (var categoryID in SccmAdminCategories)
                        {
                            writer.WriteElementString("CategoryId", categoryID);
                        }
                        writer.WriteEndElement();
                    }
                    if (SccmUserCategories.Count > 0)
                    {
                        writer.WriteStartElement("SccmUserCategories");
                        foreach (var categoryID in SccmUserCategories)
                        {
                            writer.WriteElementString("CategoryId", categoryID);
                        }
                        writer.WriteEndElement();
                    }

                    // If the only tag is "SMS00UNA", or the list is empty, nothing is written. The
                    // Intune list treats "0" the same way.
                    if (SccmAppRoleScopeTagIds.Any(i => i != "SMS00UNA"))
                    {
                        WriteRoleScopeTagIDs(writer, "SccmRoleScopeTagIDs", SccmAppRoleScopeTagIds);
                    }
                    if (SccmEnforceRoleScopeTags)
                    {
                        writer.WriteElementString("SccmEnforceRoleScopeTags", SccmEnforceRoleScopeTags.ToString().ToLower());
                    }

                    if (!string.IsNullOrEmpty(SccmFolder))
                    {
                        writer.WriteElementString("SccmFolder", SccmFolder);
                    }

                    if (DistributionOverride is not null)
                    {
                        WriteContentDistributionOverride(writer, DistributionOverride);
                    }

                    if (RunAs32On64)
                    {
                        writer.WriteElementString("RunAs32On64", string.Empty);
                    }
                }

                //Intune
                if (productType == Enums.ProductType.IntuneApp || productType == Enums.ProductType.IntuneUpdate)
                {
                    if (EnforceIntuneAssignments)
                    {
                        writer.WriteElementString("EnforceIntuneAssignments", string.Empty);
                    }

                    if (IntuneAssignments.Items.Count > 0)
                    {
                        // The collection is passed to the writer and then assigned back to the
                        // same property.
                        var assignments = IntuneAssignments;
                        WriteIntuneAssignments(writer, assignments);

                        IntuneAssignments = assignments;
                    }

                    if (PublishingOptionsOverride is not null)
                    {
                        // productType decides which profile-specific tags
                        // WritePublishingOptionsOverride writes.
                        WritePublishingOptionsOverride(writer, "PublishingOptions", PublishingOptionsOverride, productType);
                    }
                    if (IntuneCategoryIDs.Count > 0)
                    {
                        WriteCategories(writer, "IntuneCategoryIDs", IntuneCategoryIDs);
                    }

                    if (IntuneAppEspIDs.Count > 0)
                    {
                        WriteEspIDs(writer, "IntuneAppEspIDs", IntuneAppEspIDs);
                    }

                    if (IntuneAppRoleScopeTagIDs.Any(i => i != "0"))
                    {
                        WriteRoleScopeTagIDs(writer, "IntuneRoleScopeTagIDs", IntuneAppRoleScopeTagIDs);
                    }

                    if (!string.IsNullOrEmpty(IntuneNamingConvention))
                    {
                        writer.WriteElementString("IntuneNamingConvention", IntuneNamingConvention);
                        // Written only together with a non-empty convention. With an empty
                        // convention the reader falls back to the setter rule, which gives inherit
                        // = true.
                        writer.WriteElementString("InheritIntuneNamingConvention", InheritIntuneNamingConvention.ToString());
                    }
                }
            }

            writer.WriteEndElement();
        }

        private void WriteApplicableArchitectures(XmlWriter writer, Enums.ProductType productType)
        {
            // Nothing is written when the object is null or IsConfigured reports no setting. A
            // reload then leaves ApplicableArchitectures null unless other elements create it.
            if (ApplicableArchitectures == null || !ApplicableArchitectures.IsConfigured())
            {
                return;
            }

            writer.WriteStartElement("ApplicableArchitectures");

            // Each Supports flag is written as an empty marker element, which the reader ORs back
            // into SupportedArchitectures.
            if (ApplicableArchitectures.SupportsX86)
            {
                writer.WriteElementString("SupportsX86", "");
            }

            if (ApplicableArchitectures.SupportsX64)
            {
                writer.WriteElementString("SupportsX64", "");
            }

            if (ApplicableArchitectures.SupportsARM64)
            {
                writer.WriteElementString("SupportsArm64", "");
            }

            // OS requirement flags are written only for ConfigMgrApp. For Intune product types they
            // are dropped and do not come back on reload.
            if (productType == Enums.ProductType.ConfigMgrApp)
            {
                if (ApplicableArchitectures.RequiresServerOS)
                {
                    writer.WriteElementString("RequiresServerOS", "");
                }

                if (ApplicableArchitectures.RequiresWorkstationOS)
                {
                    writer.WriteElementString("RequiresWorkstationOS", "");
                }
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Mirrors GetIntuneAssignment, GetAssignmentTarget and GetAssignmentSettings: Intent goes
        /// on IntuneAssignment; Type, GroupId, FilterType and FilterId on Target; and Notifications
        /// and DeliveryOptimizationPriority on Settings. The wrapper element is written even when
        /// Items is empty.
        /// </summary>
        public static void WriteIntuneAssignments(XmlWriter writer, MobileAppAssignmentCollection assignments)
        {
            writer.WriteStartElement("IntuneAssignments");

            foreach (var assignment in assignments.Items)
            {
                writer.WriteStartElement("IntuneAssignment");
                writer.WriteAttributeString("Intent", assignment.intent.ToString());

                /*** TARGET ***/
                writer.WriteStartElement("Target");
                // Every assignment must have a target, because its TargetType is read without a
                // null check.
                writer.WriteAttributeString("Type", assignment.target.TargetType.ToString());
                // GroupId is optional on both sides. A null id writes no attribute and reads back
                // as null.
                if (assignment.target.groupId != null)
                {
                    writer.WriteAttributeString("GroupId", assignment.target.groupId.ToString());
                }
                writer.WriteAttributeString("FilterType", assignment.target.deviceAndAppManagementAssignmentFilterType.ToString());
                // FilterId is written only for a non-zero filter type. The reader reads FilterId
                // under the same condition and expects the attribute to be present.
                if (assignment.target.deviceAndAppManagementAssignmentFilterType != 0)
                {
                    writer.WriteAttributeString("FilterId", assignment.target.deviceAndAppManagementAssignmentFilterId);
                }
                writer.WriteEndElement();

                /*** SETTINGS ***/
                if (assignment.settings != null)
                {
                    writer.WriteStartElement("Settings");
                    writer.WriteAttributeString("Notifications", assignment.settings.notifications.ToString());
                    // DeliveryOptimizationPriority is written every time, though the reader
                    // accepts its absence.
                    writer.WriteAttributeString("DeliveryOptimizationPriority", assignment.settings.deliveryOptimizationPriority.ToString());

                    if (assignment.settings.restartSettings != null)
                    {
                        writer.WriteStartElement("RestartSettings");

                        // Countdown and Snooze are written only when a grace period exists. The
                        // reader needs GracePeriod, and without it skips the whole RestartSettings
                        // element.
                        if (assignment.settings.restartSettings.gracePeriodInMinutes != null)
                        {
                            writer.WriteAttributeString("GracePeriod", assignment.settings.restartSettings.gracePeriodInMinutes.ToString());

                            if (assignment.settings.restartSettings.countdownDisplayBeforeRestartInMinutes != null)
                            {
                                writer.WriteAttributeString("Countdown", assignment.settings.restartSettings.countdownDisplayBeforeRestartInMinutes.ToString());
                            }

                            if (assignment.settings.restartSettings.restartNotificationSnoozeDurationInMinutes != null)
                            {
                                writer.WriteAttributeString("Snooze", assignment.settings.restartSettings.restartNotificationSnoozeDurationInMinutes.ToString());
                            }
                        }
                        writer.WriteEndElement();
                    }

                    if (assignment.settings.installTimeSettings != null)
                    {
                        writer.WriteStartElement("InstallSettings");
                        // UseLocalTime is written every time, because the reader requires it.
                        writer.WriteAttributeString("UseLocalTime", assignment.settings.installTimeSettings.useLocalTime.ToString());

                        if (assignment.settings.installTimeSettings.startDateOffset != null)
                        {
                            writer.WriteAttributeString("StartDateOffset", assignment.settings.installTimeSettings.startDateOffset.ToString());
                            // The "u" format writes the universal sortable form, for example
                            // "2024-01-05 13:00:00Z". StartTimeOffset must have a value whenever
                            // StartDateOffset does, or .Value throws here.
                            writer.WriteAttributeString("StartTimeOffset", $"{assignment.settings.installTimeSettings.startTimeOffset.Value:u}");
                        }

                        if (assignment.settings.installTimeSettings.deadlineDateOffset != null)
                        {
                            writer.WriteAttributeString("DeadlineDateOffset", assignment.settings.installTimeSettings.deadlineDateOffset.ToString());
                            writer.WriteAttributeString("DeadlineTimeOffset", $"{assignment.settings.installTimeSettings.deadlineTimeOffset.Value:u}");
                        }

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                }

                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }

        private void WritePublishingOptionsOverride(XmlWriter writer, string elementName, PublishingOptions publishingOptionsOverride, Enums.ProductType productType)
        {
            writer.WriteStartElement(elementName);

            // Only IntuneApp is written as the application profile. IntuneUpdate and every other
            // product type use the update-side values.
            var isApplication = productType == Enums.ProductType.IntuneApp;

            // The combined tags carry the value of the profile being written; the profile-specific
            // tags are written below.
            writer.WriteElementString("CopyAssignments", (isApplication ? publishingOptionsOverride.CopyAssignmentsApplications : publishingOptionsOverride.CopyAssignmentsUpdates).ToString());
            writer.WriteElementString("CopyRequirements", (isApplication ? publishingOptionsOverride.CopyRequirementsApplications : publishingOptionsOverride.CopyRequirementsUpdates).ToString());
            writer.WriteElementString("DeleteAssignments", (isApplication ? publishingOptionsOverride.DeleteAssignmentsApplications : publishingOptionsOverride.DeleteAssignmentsUpdates).ToString());
            writer.WriteElementString("UpdateAppDependencies", (isApplication ? publishingOptionsOverride.CopyDependenciesApplications : publishingOptionsOverride.CopyDependenciesUpdates).ToString());

            // Each product type writes only its own profile-specific tags. Reading the result back
            // therefore yields explicit values for that profile and fallback values for the other
            // one.
            switch (productType)
            {
                // Example: an IntuneApp override with CopyAssignmentsApplications true and
                // CopyAssignmentsUpdates false writes CopyAssignments True and
                // CopyAssignmentsApplications True. On reload, CopyAssignmentsUpdates is absent
                // and falls back to True.
                case Enums.ProductType.IntuneApp:
                    writer.WriteElementString("AllowAvailableUninstall", publishingOptionsOverride.AllowAvailableUninstall.ToString());
                    writer.WriteElementString("UpdateEspAssociation", publishingOptionsOverride.UpdateEspAssociation.ToString());
                    writer.WriteElementString("CopyAssignmentsApplications", publishingOptionsOverride.CopyAssignmentsApplications.ToString());
                    writer.WriteElementString("CopyRequirementsApplications", publishingOptionsOverride.CopyRequirementsApplications.ToString());
                    writer.WriteElementString("DeleteAssignmentsApplications", publishingOptionsOverride.DeleteAssignmentsApplications.ToString());
                    writer.WriteElementString("CopyDependenciesApplications", publishingOptionsOverride.CopyDependenciesApplications.ToString());
                    writer.WriteStartElement("DeleteApps");
                    if (publishingOptionsOverride.DeleteApplications)
                    {
                        // RetainApps is written only when deleting is on, matching the reader's
                        // condition.
                        writer.WriteAttributeString("RetainApps", publishingOptionsOverride.ApplicationRetentionRange.ToString());
                    }
                    // WriteString writes "True" or "False", which Convert.ToBoolean accepts.
                    writer.WriteString(publishingOptionsOverride.DeleteApplications.ToString());
                    writer.WriteEndElement();
                    writer.WriteStartElement("DelayApps");
                    if (publishingOptionsOverride.DelayApplications)
                    {
                        // DelayApps and DelayUpdates share the DelayDays attribute name.
                        writer.WriteAttributeString("DelayDays", publishingOptionsOverride.ApplicationDelayRange.ToString());
                    }
                    writer.WriteString(publishingOptionsOverride.DelayApplications.ToString());
                    writer.WriteEndElement();
                    break;
                case Enums.ProductType.IntuneUpdate:
                    writer.WriteElementString("CopyAssignmentsUpdates", publishingOptionsOverride.CopyAssignmentsUpdates.ToString());
                    writer.WriteElementString("CopyRequirementsUpdates", publishingOptionsOverride.CopyRequirementsUpdates.ToString());
                    writer.WriteElementString("DeleteAssignmentsUpdates", publishingOptionsOverride.DeleteAssignmentsUpdates.ToString());
                    writer.WriteElementString("CopyDependenciesUpdates", publishingOptionsOverride.CopyDependenciesUpdates.ToString());
                    writer.WriteStartElement("DeleteUpdates");
                    if (publishingOptionsOverride.DeleteUpdates)
                    {
                        writer.WriteAttributeString("RetainUpdates", publishingOptionsOverride.UpdateRetentionRange.ToString());
                    }
                    writer.WriteString(publishingOptionsOverride.DeleteUpdates.ToString());
                    writer.WriteEndElement();
                    writer.WriteStartElement("DelayUpdates");
                    if (publishingOptionsOverride.DelayUpdates)
                    {
                        writer.WriteAttributeString("DelayDays", publishingOptionsOverride.UpdateDelayRange.ToString());
                    }
                    writer.WriteString(publishingOptionsOverride.DelayUpdates.ToString());
                    writer.WriteEndElement();
                    break;
            }

            // A null MaxRunTime and the value 120 both write nothing. On reading, Win32MaxRuntime
            // is then absent and the property keeps the default of a freshly constructed
            // PublishingOptions.
            if (publishingOptionsOverride.MaxRunTime != null && publishingOptionsOverride.MaxRunTime != 120) // default
            {
                writer.WriteElementString("Win32MaxRuntime", publishingOptionsOverride.MaxRunTime.ToString());
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Writes the wrapper element even for an empty list. GetCategories and GetSccmCategories
        /// read the CategoryId children back.
        /// </summary>
        public static void WriteCategories(XmlWriter writer, string elementName, List<string> categories)
        {
            writer.WriteStartElement(elementName);

            foreach (var categoryID in categories)
            {
                writer.WriteElementString("CategoryId", categoryID);
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// blockingPolicy must be non-null, because its Policy is read first. Only a Notify policy
        /// gets a NotificationPolicy child, and only AllowDefer gets a DeferPolicy child, matching
        /// the reader's conditions.
        /// </summary>
        public static void WriteBlockingProcessManagementPolicy(XmlWriter writer, BlockingProcessManagementPolicy blockingPolicy)
        {
            // A disabled policy writes nothing. On reload the property then keeps a new default
            // policy.
            if (blockingPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                writer.WriteStartElement("BlockingProcessManagementPolicy");
                writer.WriteAttributeString("Policy", blockingPolicy.Policy.ToString());

                if (blockingPolicy.PreventConflictingProcessRestart)
                {
                    // The restart-prevention attribute is kept only for the kill and notify
                    // policies. Other policies drop it.
                    if (blockingPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill || blockingPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
                    {
                        writer.WriteAttributeString("PreventConflictingProcessRestart", blockingPolicy.PreventConflictingProcessRestart.ToString());
                    }
                }
                if (blockingPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
                {
                    writer.WriteStartElement("NotificationPolicy");
                    // Exactly one of TimeOutUseMaxRuntime and Timeout is written, and
                    // TimeOutUseMaxRuntime is written only as True.
                    if (blockingPolicy.NotificationPolicy.TimeOutUseMaxRuntime)
                    {
                        writer.WriteAttributeString("TimeOutUseMaxRuntime", blockingPolicy.NotificationPolicy.TimeOutUseMaxRuntime.ToString());
                    }
                    else
                    {
                        writer.WriteAttributeString("Timeout", blockingPolicy.NotificationPolicy.TimeOut.ToString());
                    }
                    writer.WriteAttributeString("Policy", blockingPolicy.NotificationPolicy.Policy.ToString());
                    writer.WriteAttributeString("FocusAssistPolicy", blockingPolicy.NotificationPolicy.FocusAssistPolicy.ToString());

                    if (blockingPolicy.NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                    {
                        writer.WriteStartElement("DeferPolicy");
                        // DefaultAction is written for every AllowDefer policy, while DeferCount
                        // and DeadLine depend on the defer policy below.
                        writer.WriteAttributeString("DefaultAction", blockingPolicy.NotificationPolicy.DeferPolicy.DefaultAction.ToString());
                        writer.WriteAttributeString("Policy", blockingPolicy.NotificationPolicy.DeferPolicy.Policy.ToString());

                        if (blockingPolicy.NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Count)
                        {
                            writer.WriteAttributeString("DeferCount", blockingPolicy.NotificationPolicy.DeferPolicy.DeferCount.ToString());
                        }

                        if (blockingPolicy.NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Deadline)
                        {
                            writer.WriteAttributeString("DeadLine", blockingPolicy.NotificationPolicy.DeferPolicy.Deadline.ToString());
                        }
                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
        }
        #endregion

        #region Override methods
        /// <summary>
        /// Clones this instance.
        /// </summary>
        /// <returns></returns>
        public override SearchPattern Clone()
        {
            // MemberwiseClone shares references, so every mutable collection and policy is copied
            // here. The list copies are shallow: DisplayInfo, RegistryDetection and
            // SelfUpdaterAction elements are still shared with the source.
            // PublishingOptionsOverride, DistributionOverride and AdditionalDownloadHeaders are
            // not copied and stay shared.
            var retVal = (SearchPattern)this.MemberwiseClone();
            retVal.AdditionalFiles = new List<string>(this.AdditionalFiles);
            retVal.AdditionalFolders = new List<string>(this.AdditionalFolders);
            retVal.BlockingProcessManagementPolicy = BlockingProcessManagementPolicy.Clone();
            retVal.DisplayInfoCollection = new List<DisplayInfo>(this.DisplayInfoCollection);
            retVal.IntuneAssignments = this.IntuneAssignments.Clone();
            retVal.IntuneCategoryIDs = new List<string>(this.IntuneCategoryIDs);
            retVal.IntuneAppEspIDs = new List<string>(this.IntuneAppEspIDs);
            retVal.IntuneAppRoleScopeTagIDs = new List<string>(this.IntuneAppRoleScopeTagIDs);
            retVal.RegKeyDetection = new List<RegistryDetection>(this.RegKeyDetection);
            retVal.SccmAdminCategories = new List<string>(this.SccmAdminCategories);
            retVal.SccmAppRoleScopeTagIds = new List<string>(this.SccmAppRoleScopeTagIds);
            retVal.SccmUserCategories = new List<string>(this.SccmUserCategories);
            retVal.SelfUpdaterActions = new List<SelfUpdaterAction>(this.SelfUpdaterActions);

            // Value-type properties, strings and the three backing fields come across through
            // MemberwiseClone and need no copying.
            return retVal;
        }

        public override string ToString()
        {
            // Example: Vendor "Vendor1" and Product "App1" give "Vendor1:App1". A null part
            // concatenates as empty, so a null Product gives "Vendor1:".
            return this.Vendor + ":" + this.Product;
        }
        #endregion

        #region Public methods

        public bool MatchesProduct(Product product)
        {
            //if the pattern and the product both have IDs, compare those first
            //this is how, for instance, Adobe stays Adobe even when companies are acquired
            if (product.VendorId.HasValue && VendorId.HasValue && product.ProductId.HasValue && ProductId.HasValue)
            {
                // If all four ids are present but differ, the result is false. The name checks
                // below are not used as a fallback in that case.
                if (VendorId.Value == product.VendorId.Value && ProductId.Value == product.ProductId.Value)
                    return true;
            }
            //otherwise the provided vendor and product names must match
            else if (string.Equals(Vendor, product.VendorName, StringComparison.OrdinalIgnoreCase) && string.Equals(Product, product.Name, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }
            //or the vendor name matches and the product name matches a previous name of the product
            else if (string.Equals(Vendor, product.VendorName, StringComparison.OrdinalIgnoreCase) && (string.Equals(Product, product.Name, StringComparison.OrdinalIgnoreCase) || product.PreviousNames.Contains(Product, StringComparer.InvariantCultureIgnoreCase)))
            {
                return true;
            }

            // Example: matching names but different ids, with all four ids present, gives false. A
            // pattern without a ProductId falls through to the name check, even when the product
            // has ids.
            return false;
        }

        public void UpdateFlags(ProductFlags newFlags)
        {
            // Clearing all flags here means that flags missing from newFlags are reset to false or
            // null rather than kept.
            PauseTimestamp = newFlags.IsPaused ? newFlags.PauseFlag.PauseTimestamp : null;
            // newFlags.PauseFlag must be non-null whenever IsPaused is true. A null RepublishFlag
            // resets all three republish flags to false through ??.
            RepublishProduct = newFlags.RepublishFlag?.RepublishProduct ?? false;
            RecreateAssignments = newFlags.RepublishFlag?.RecreateAssignments ?? false;
            SupersedesOriginalUpdate = newFlags.RepublishFlag?.SupersedesOriginalUpdate ?? false;
            RecreateDetectionScript = newFlags.RecreateDetection;
            PublishNow = newFlags.PublishNow;
        }

        /// <summary>
        /// Copies the three ids even when they are null. A product without ids therefore clears
        /// them, and MatchesProduct then compares names.
        /// </summary>
        public void UpdateIdValues(Product product)
        {
            ProductId = product.ProductId;
            VendorId = product.VendorId;
            CatalogProductId = product.CatalogProductId;
            ModelsLog.Information?.Invoke($"Updated ID values for {this} to {VendorId}:{ProductId}");
        }
        #endregion

        #region Public Static Methods
        public static SearchPattern FromSCCMProduct(Product currentProduct, Vendor currentVendor, ProductConfiguration configuration = null)
        {
            // Chaining through this() adds the default English DisplayInfo, which is cleared
            // below.
            var finalPattern = new SearchPattern(currentProduct.ProductId, currentVendor.VendorId);

            // Uses the same options rule as the Product constructor: the configuration's
            // RightClickOptions when present, and the product's otherwise.
            var options = configuration?.RightClickOptions ?? currentProduct.RightClickOptions;

            finalPattern.ConfigId = configuration?.ConfigId;
            finalPattern.ConfigurationEnabled = configuration?.Enabled ?? true;

            finalPattern.CatalogProductId = currentProduct.CatalogProductId;
            // Both factories set this, so every pattern they build is saved with
            // resolvedSnapshot="true".
            finalPattern.IsResolvedSnapshot = true;

            // Process
            finalPattern.AdditionalArg = options.AdditionalArg;
            finalPattern.CommandLineOverride = options.CommandLineOverride;

            // Properties
            finalPattern.Vendor = currentVendor.Name;
            finalPattern.Product = currentProduct.Name;
            // For SCCM, an empty custom name falls back to the configuration name when a
            // configuration exists. The Intune factory has no such fallback.
            finalPattern.CustomName = string.IsNullOrWhiteSpace(options.CustomName) && configuration != null
                ? configuration.Name
                : options.CustomName;
            finalPattern.ConfigurationName = configuration?.Name ?? string.Empty;
            ModelsLog.Debug?.Invoke(
                $"SearchPattern.FromSCCMProduct: product='{currentProduct.Name}' configId={configuration?.ConfigId:D} configuration.Name='{configuration?.Name}' effectiveOptions.CustomName='{options.CustomName}' => CustomName='{finalPattern.CustomName}' ConfigurationName='{finalPattern.ConfigurationName}'");
            finalPattern.ExcludedFromAutoEnroll = options.ExcludedFromAutoEnroll;
            finalPattern.Include = currentProduct.IncludeRule;
            // The constructor's default English entry is removed, so only the chosen source's
            // display info remains.
            finalPattern.DisplayInfoCollection.Clear(); // Clear prepopulated English string
            finalPattern.DisplayInfoCollection.AddRange(
                configuration?.DisplayInfoCollection?.Count > 0
                    ? configuration.DisplayInfoCollection
                    : currentProduct.DisplayInfoCollection);
            finalPattern.SilentUninstallArg = currentProduct.SilentUninstallArgument;
            finalPattern.EnforcedUninstallArgument = currentProduct.EnforcedUninstallArgument;
            finalPattern.UninstallUseMainFile = currentProduct.UninstallUseMainFile;
            finalPattern.UseUninstallString = currentProduct.UseUninstallString;
            finalPattern.SqlSearchInclude = currentProduct.SqlSearchInclude;
            finalPattern.Exclude = currentProduct.ExcludeRule;
            finalPattern.SqlSearchExclude = currentProduct.SqlSearchExclude;
            finalPattern.SqlSearchTarget = currentProduct.SqlSearchTarget;
            finalPattern.SqlSearchVersionInclude = currentProduct.SqlSearchVersionInclude;
            // For SCCM, the product's kill list is kept when install behavior is enabled, or when
            // the policy is neither Disabled nor ExitVendor. && binds tighter than ||, so
            // EnableInstallBehavior alone is enough.
            finalPattern.KillProcessList = (options.EnableInstallBehavior || options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None && options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip) ? currentProduct.KillProcessList : string.Empty;
            finalPattern.CustomizedKillProcessList = options.CustomizedKillProcessList;
            // The skip list is used only by the ExitVendor policy and is cleared for every other
            // policy.
            finalPattern.SkipProcessList = options.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip ? currentProduct.SkipProcessList : string.Empty;
            // Examples: policy None with EnableInstallBehavior false gives an empty kill list and
            // an empty skip list. Policy Kill gives the product's kill list and an empty skip
            // list. Policy Skip gives an empty kill list unless install behavior is enabled,
            // together with the product's skip list.
            finalPattern.CustomizedSkipProcessList = options.CustomizedSkipProcessList;
            finalPattern.BlockingProcessManagementPolicy = options.BlockingProcessManagementPolicy.Clone();
            finalPattern.PreCommand = options.PreCommand;
            finalPattern.PreCommandArgument = options.PreCommandArgument;
            finalPattern.PreCommandUninstall = options.PreCommandUninstall;
            finalPattern.PreCommandArgumentUninstall = options.PreCommandArgumentUninstall;
            finalPattern.RunPreScriptBeforeSkipOrKill = options.RunPreScriptBeforeSkipOrKill;
            finalPattern.RunPreScriptBeforeSkipOrKillUninstall = options.RunPreScriptBeforeSkipOrKillUninstall;
            finalPattern.AbortOnPreScriptFail = options.AbortOnPreScriptFail;
            finalPattern.AbortOnPreScriptFailUninstall = options.AbortOnPreScriptFailUninstall;

            // The recommended script paths are copied only when accepted. A declined script keeps
            // empty paths, so HasScript and the custom-update reasons ignore it.
            if (currentProduct.IsRecommendedPreScriptAccepted)
            {
                finalPattern.RecommendedPreScriptPath = currentProduct.RecommendedPreScriptPath;
                finalPattern.RecommendedPreScriptArgument = currentProduct.RecommendedPreScriptArgument;
                finalPattern.RecommendedPreScriptSkipOnBadExit = currentProduct.RecommendedPreScriptSkipOnBadExit;
                finalPattern.IsRecommendedPreScriptAccepted = true;
            }
            else
            {
                finalPattern.IsRecommendedPreScriptAccepted = false;
            }

            // On a new pattern the list is already empty, so Clear changes nothing; the Any check
            // only avoids an empty AddRange.
            finalPattern.RegKeyDetection.Clear();
            if (currentProduct.RegKeyDetection.Any())
            {
                finalPattern.RegKeyDetection.AddRange(currentProduct.RegKeyDetection);
            }

            finalPattern.RequiredPreScriptPath = currentProduct.RequiredPreScriptPath;
            finalPattern.RequiredPreScriptArgument = currentProduct.RequiredPreScriptArgument;
            finalPattern.RequiredPreScriptSkipOnBadExit = currentProduct.RequiredPreScriptSkipOnBadExit;
            finalPattern.RunAs32On64 = currentProduct.RunAs32On64;

            if (currentProduct.IsRecommendedPostScriptAccepted)
            {
                finalPattern.RecommendedPostScriptPath = currentProduct.RecommendedPostScriptPath;
                finalPattern.RecommendedPostScriptArgument = currentProduct.RecommendedPostScriptArgument;
                finalPattern.IsRecommendedPostScriptAccepted = true;
            }
            else
            {
                finalPattern.IsRecommendedPostScriptAccepted = false;
            }

            finalPattern.RequiredPostScriptPath = currentProduct.RequiredPostScriptPath;
            finalPattern.RequiredPostScriptArgument = currentProduct.RequiredPostScriptArgument;
            finalPattern.PostCommand = options.PostCommand;
            finalPattern.PostCommandArgument = options.PostCommandArgument;
            finalPattern.PostCommandUninstall = options.PostCommandUninstall;
            finalPattern.PostCommandArgumentUninstall = options.PostCommandArgumentUninstall;

            // Options codes replace product codes, as in the Product constructor. When both are
            // empty, the list stays empty.
            if (options.ReturnCodes.Any())
            {
                finalPattern.ReturnCodes.AddRange(options.ReturnCodes);
            }
            else if (currentProduct.ReturnCodes.Any())
            {
                finalPattern.ReturnCodes.AddRange(currentProduct.ReturnCodes);
            }

            finalPattern.ShortcutFileName = options.IsDeleteShortCutEnabled ? currentProduct.ShortcutFileName : string.Empty;

            // Actions are copied only when the feature is enabled and the product has actions. The
            // override is still recorded whenever actions exist.
            if (options.IsDisableSelfUpdaterEnabled && currentProduct.SelfUpdaterActions.Count != 0)
            {
                finalPattern.SelfUpdaterActions.Clear();
                finalPattern.SelfUpdaterActions.AddRange(currentProduct.SelfUpdaterActions);
            }

            if (currentProduct.SelfUpdaterActions.Count != 0)
            {
                finalPattern.DisableSelfUpdaterOverride = options.DisableSelfUpdaterOverride;
            }

            // Logging settings are copied only for products that support logging. Otherwise the
            // pattern keeps logging disabled by default.
            if (currentProduct.SupportsLogging)
            {
                finalPattern.ConfigureLogging(options.LoggingOptions);
                finalPattern.LoggingSwitch = currentProduct.LoggingSwitch;
            }

            finalPattern.TransformFile = options.TransformFile;
            finalPattern.CabTransformFile = options.CabTransformFile;
            finalPattern.AdditionalFiles.AddRange(options.AdditionalFiles);
            finalPattern.AdditionalFolders.AddRange(options.AdditionalFolders);
            // MaxRuntime and EstimatedRuntime are copied only in this factory; FromIntuneProduct
            // leaves their initializer values.
            finalPattern.MaxRuntime = options.MaxRuntime;
            finalPattern.EstimatedRuntime = options.EstimatedRuntime;
            finalPattern.ConfigMgrAllowUserInteraction = options.ConfigMgrAllowUserInteraction;
            // The requested behavior is passed through ClampInstallationBehavior together with the
            // product's own behavior.
            finalPattern.AppInstallBehavior = TordeNia.Product.ClampInstallationBehavior(currentProduct.InstallationBehavior, options.AppInstallBehavior);
            finalPattern.ConfigMgrAppLogonRequirement = options.ConfigMgrAppLogonRequirement;
            finalPattern.ConfigMgrAppProgramVisibility = options.ConfigMgrAppProgramVisibility;
            finalPattern.ConfigMgrAppRestartBehavior = options.ConfigMgrAppRestartBehavior;
            // This is the same EnableInstallBehavior switch that may have kept the product's kill
            // list above.
            finalPattern.SetInstallBehavior = options.EnableInstallBehavior;

            // A per-user install forces the ConfigMgr logon requirement to "only when a user is
            // logged on" and allows user interaction, overriding the options copied above.
            if (finalPattern.AppInstallBehavior == ScriptRunnerEnums.InstallationBehavior.User)
            {
                finalPattern.ConfigMgrAppLogonRequirement = Enums.LogonRequirement.OnlyLoggedOn;
                finalPattern.ConfigMgrAllowUserInteraction = true;
            }

            finalPattern.SccmAppUpdateMode = options.SccmAppUpdateMode;

            // Retention is copied only when enabled, range and delete-deployments are all set. A
            // partly set group leaves all of these null.
            if (options.EnableSccmAppRetention != null && options.SccmAppRetentionRange != null && options.SccmAppRetentionDeleteDeployments != null)
            {
                finalPattern.EnableSccmAppRetention = options.EnableSccmAppRetention;
                finalPattern.SccmAppRetentionRange = options.SccmAppRetentionRange;
                // RemoveAdminCategories is not part of the check above, so it may still be null
                // after the copy, and the writer then emits False.
                finalPattern.SccmAppRetentionRemoveAdminCategories = options.SccmAppRetentionRemoveAdminCategories;
                finalPattern.SccmAppRetentionDeleteDeployments = options.SccmAppRetentionDeleteDeployments;
            }

            if (options.SccmAppUpgradeDelay is not null)
            {
                finalPattern.SccmAppUpgradeDelay = options.SccmAppUpgradeDelay;
            }

            finalPattern.SccmFolder = options.SccmFolder;
            finalPattern.IsFeatured = options.IsFeatured;
            // ?.Clone keeps null when the options have no override, and the writer skips a null
            // override.
            finalPattern.DistributionOverride = options.DistributionOverride?.Clone();
            // Appended to the new pattern's empty lists, so these lists are separate list objects
            // from the options' lists.
            finalPattern.SccmAdminCategories.AddRange(options.SccmAdminCategories);
            finalPattern.SccmUserCategories.AddRange(options.SccmUserCategories);

            // The default list of a bare "SMS00UNA" is not copied, so the pattern's own list stays
            // unchanged.
            if (options.SccmRoleScopeTagIDs.Any(r => r != "SMS00UNA"))
            {
                finalPattern.SccmAppRoleScopeTagIds.Clear();
                finalPattern.SccmAppRoleScopeTagIds.AddRange(options.SccmRoleScopeTagIDs);
            }

            finalPattern.SccmEnforceRoleScopeTags = options.SccmEnforceRoleScopeTags;

            // Assigned by reference, so the pattern and the product share one
            // ApplicableArchitectures object, and OR-ing flags in through the pattern also changes
            // the product's object.
            finalPattern.ApplicableArchitectures = currentProduct.ApplicableArchitectures;
            finalPattern.SkipRegistryKeyValidation = currentProduct.SkipRegistryKeyValidation;
            finalPattern.SkipMsiCodeValidation = currentProduct.SkipMsiCodeValidation;

            return finalPattern;
        }
        public static SearchPattern FromIntuneProduct(Product currentProduct, Vendor currentVendor, Tenant tenant, ProductConfiguration configuration = null)
        {
            // Starts the same way as FromSCCMProduct: the chaining constructor adds the English
            // entry that is cleared a few lines below.
            var finalPattern = new SearchPattern(currentProduct.ProductId, currentVendor.VendorId);
            var options = configuration?.RightClickOptions ?? currentProduct.RightClickOptions;
            
            finalPattern.ConfigId = configuration?.ConfigId;
            finalPattern.ConfigurationEnabled = configuration?.Enabled ?? true;
            finalPattern.CatalogProductId = currentProduct.CatalogProductId;
            finalPattern.IsResolvedSnapshot = true;

            // Process
            finalPattern.AdditionalArg = options.AdditionalArg;
            finalPattern.CommandLineOverride = options.CommandLineOverride;

            // Properties
            finalPattern.Vendor = currentVendor.Name;
            finalPattern.Product = currentProduct.Name;
            finalPattern.CustomName = options.CustomName;
            finalPattern.ConfigurationName = configuration?.Name ?? string.Empty;
            ModelsLog.Debug?.Invoke(
                $"SearchPattern.FromIntuneProduct: product='{currentProduct.Name}' configId={configuration?.ConfigId:D} configuration.Name='{configuration?.Name}' effectiveOptions.CustomName='{options.CustomName}' => CustomName='{finalPattern.CustomName}' ConfigurationName='{finalPattern.ConfigurationName}'");
            finalPattern.ExcludedFromAutoEnroll = options.ExcludedFromAutoEnroll;
            finalPattern.Include = currentProduct.IncludeRule;
            finalPattern.DisplayInfoCollection.Clear(); // Clear pre-populated English string
            finalPattern.DisplayInfoCollection.AddRange(configuration?.DisplayInfoCollection?.Count > 0 ? configuration.DisplayInfoCollection : currentProduct.DisplayInfoCollection);
            finalPattern.SilentUninstallArg = currentProduct.SilentUninstallArgument;
            finalPattern.EnforcedUninstallArgument = currentProduct.EnforcedUninstallArgument;
            finalPattern.UninstallUseMainFile = currentProduct.UninstallUseMainFile;
            finalPattern.UseUninstallString = currentProduct.UseUninstallString;
            // Copied here, but the writer emits RunAs32On64 only for ConfigMgrApp, so it is not
            // saved for the Intune product types.
            finalPattern.RunAs32On64 = currentProduct.RunAs32On64;
            finalPattern.SqlSearchInclude = currentProduct.SqlSearchInclude;
            finalPattern.SqlSearchTarget = currentProduct.SqlSearchTarget;
            finalPattern.SqlSearchVersionInclude = currentProduct.SqlSearchVersionInclude;
            finalPattern.Exclude = currentProduct.ExcludeRule;
            finalPattern.SqlSearchExclude = currentProduct.SqlSearchExclude;
            // For Intune, the kill list depends only on the policy, and the install-behavior
            // switch has no effect here.
            finalPattern.KillProcessList = options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None && options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip ? currentProduct.KillProcessList : string.Empty;
            finalPattern.CustomizedKillProcessList = options.CustomizedKillProcessList;
            finalPattern.SkipProcessList = options.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip ? currentProduct.SkipProcessList : string.Empty;
            finalPattern.CustomizedSkipProcessList = options.CustomizedSkipProcessList;
            finalPattern.BlockingProcessManagementPolicy = options.BlockingProcessManagementPolicy.Clone();
            finalPattern.PreCommand = options.PreCommand;
            finalPattern.PreCommandArgument = options.PreCommandArgument;
            finalPattern.PreCommandUninstall = options.PreCommandUninstall;
            finalPattern.PreCommandArgumentUninstall = options.PreCommandArgumentUninstall;
            finalPattern.RunPreScriptBeforeSkipOrKill = options.RunPreScriptBeforeSkipOrKill;
            finalPattern.RunPreScriptBeforeSkipOrKillUninstall = options.RunPreScriptBeforeSkipOrKillUninstall;
            finalPattern.AbortOnPreScriptFail = options.AbortOnPreScriptFail;
            finalPattern.AbortOnPreScriptFailUninstall = options.AbortOnPreScriptFailUninstall;
            finalPattern.IsFeatured = options.IsFeatured;

            if (currentProduct.IsRecommendedPreScriptAccepted)
            {
                finalPattern.RecommendedPreScriptPath = currentProduct.RecommendedPreScriptPath;
                finalPattern.RecommendedPreScriptArgument = currentProduct.RecommendedPreScriptArgument;
                finalPattern.RecommendedPreScriptSkipOnBadExit = currentProduct.RecommendedPreScriptSkipOnBadExit;
                finalPattern.IsRecommendedPreScriptAccepted = true;
            }
            else
            {
                finalPattern.IsRecommendedPreScriptAccepted = false;
            }

            finalPattern.RegKeyDetection.Clear();
            if (currentProduct.RegKeyDetection.Any())
            {
                finalPattern.RegKeyDetection.AddRange(currentProduct.RegKeyDetection);
            }

            finalPattern.RequiredPreScriptPath = currentProduct.RequiredPreScriptPath;
            finalPattern.RequiredPreScriptArgument = currentProduct.RequiredPreScriptArgument;
            finalPattern.RequiredPreScriptSkipOnBadExit = currentProduct.RequiredPreScriptSkipOnBadExit;

            if (currentProduct.IsRecommendedPostScriptAccepted)
            {
                finalPattern.RecommendedPostScriptPath = currentProduct.RecommendedPostScriptPath;
                finalPattern.RecommendedPostScriptArgument = currentProduct.RecommendedPostScriptArgument;
                finalPattern.IsRecommendedPostScriptAccepted = true;
            }
            else
            {
                finalPattern.IsRecommendedPostScriptAccepted = false;
            }

            finalPattern.RequiredPostScriptPath = currentProduct.RequiredPostScriptPath;
            finalPattern.RequiredPostScriptArgument = currentProduct.RequiredPostScriptArgument;
            finalPattern.PostCommand = options.PostCommand;
            finalPattern.PostCommandArgument = options.PostCommandArgument;
            finalPattern.PostCommandUninstall = options.PostCommandUninstall;
            finalPattern.PostCommandArgumentUninstall = options.PostCommandArgumentUninstall;

            if (options.ReturnCodes.Any())
            {
                finalPattern.ReturnCodes.AddRange(options.ReturnCodes);
            }
            else if (currentProduct.ReturnCodes.Any())
            {
                finalPattern.ReturnCodes.AddRange(currentProduct.ReturnCodes);
            }

            finalPattern.ShortcutFileName = options.IsDeleteShortCutEnabled ? currentProduct.ShortcutFileName : string.Empty;

            if (options.IsDisableSelfUpdaterEnabled && currentProduct.SelfUpdaterActions.Count != 0)
            {
                finalPattern.SelfUpdaterActions.Clear();
                finalPattern.SelfUpdaterActions.AddRange(currentProduct.SelfUpdaterActions);
            }

            if (currentProduct.SelfUpdaterActions.Count != 0)
            {
                finalPattern.DisableSelfUpdaterOverride = options.DisableSelfUpdaterOverride;
            }

            if (currentProduct.SupportsLogging)
            {
                finalPattern.ConfigureLogging(options.LoggingOptions);
                finalPattern.LoggingSwitch = currentProduct.LoggingSwitch;
            }

            finalPattern.TransformFile = options.TransformFile;
            finalPattern.CabTransformFile = options.CabTransformFile;
            finalPattern.AdditionalFiles.AddRange(options.AdditionalFiles);
            finalPattern.AdditionalFolders.AddRange(options.AdditionalFolders);
            finalPattern.SkipRegistryKeyValidation = currentProduct.SkipRegistryKeyValidation;
            finalPattern.SkipMsiCodeValidation = currentProduct.SkipMsiCodeValidation;
            // For Intune, the product's installation behavior is used directly without clamping.
            finalPattern.AppInstallBehavior = currentProduct.InstallationBehavior;
            // Copied only by this factory, and the writer saves it only for the two Intune product
            // types.
            finalPattern.EnforceIntuneAssignments = options.EnforceIntuneAssignments;
            // The assignment item list is shared with the options object and not copied.
            finalPattern.IntuneAssignments.Items = options.IntuneAssignments.Items;

            // The override is stored only when it differs from the tenant's settings for
            // applications or updates. If both match, null is stored and nothing is written.
            if (!tenant.PublishingSettings.AppSettingsEqual(options.PublishingOptionsOverride) ||
                !tenant.PublishingSettings.UpdateSettingsEqual(options.PublishingOptionsOverride))
            {
                // Example: an override that differs from the tenant only in its update settings is
                // stored whole, including application settings that equal the tenant's.
                finalPattern.PublishingOptionsOverride = options.PublishingOptionsOverride;
            }
            else
            {
                finalPattern.PublishingOptionsOverride = null;
            }
            // Appended to the new pattern's empty lists.
            finalPattern.IntuneCategoryIDs.AddRange(options.IntuneCategoryIDs);
            finalPattern.IntuneAppEspIDs.AddRange(options.IntuneAppEspIDs);
            // The default Intune tag "0" alone is not copied.
            if (options.IntuneAppRoleScopeTagIds.Any(t => t != "0"))
            {
                finalPattern.IntuneAppRoleScopeTagIDs.Clear();
                finalPattern.IntuneAppRoleScopeTagIDs.AddRange(options.IntuneAppRoleScopeTagIds);
            }

            // The setter derives the inherit flag from the value. The next line then overwrites it
            // with the options' own flag, so these two lines must keep this order.
            finalPattern.IntuneNamingConvention = options.IntuneNamingConvention;
            finalPattern.InheritIntuneNamingConvention = options.InheritIntuneNamingConvention;
            // Shared with the product by reference, as in FromSCCMProduct.
            finalPattern.ApplicableArchitectures = currentProduct.ApplicableArchitectures;
            return finalPattern;
        }
        #endregion
    }
}
