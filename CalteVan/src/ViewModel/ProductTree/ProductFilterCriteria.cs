/*
 * Holds a product-tree filter as a set of nullable flags plus a case-insensitive language set,
 * where null means that dimension is not filtered. Callers can reset every value with Clear, trim
 * the state to one product type with StripInapplicableFilters, and ask whether any filter, the
 * flag-dependent filters or the configuration filters are set. Capture flattens the state to
 * string pairs keyed by property name, and Apply reads such pairs back. A dictionary produced by
 * Capture therefore restores the same flags and language set.
 */
using static PelbeFen.Enums;
using System.Collections.Generic;
using System;

namespace CalteVan.ViewModel.ProductTree
{
    /// <summary>
    /// Snapshot of every filter's *intent*, which can be captured to a
    /// dictionary and applied back again.
    /// </summary>
    /// <remarks>
    /// Tri-state semantics:
    /// <list type="bullet">
    ///   <item><description><b>null</b>: not specified. Don't filter on this dimension.</description></item>
    ///   <item><description><b>false</b>: negative. Exclude rows where this is true.</description></item>
    ///   <item><description><b>true</b>: positive. Only include rows where this is true.</description></item>
    /// </list>
    /// The dictionary serialisation encodes null as an empty string so the
    /// round trip preserves the tri-state. Missing keys map to
    /// &quot;not specified&quot;.
    /// </remarks>
    public sealed class ProductFilterCriteria
    {
        public bool? ByEnabled { get; set; }
        /// <summary>
        /// IsPaused is counted by HasFlagDependentActive together with the three deploy-operation
        /// flags at the end of the class, so changing it affects that property as well as
        /// HasAnyActive.
        /// </summary>
        public bool? IsPaused { get; set; }

        // ----- Singles & Dependencies -----
        public bool? HasConfigurations { get; set; }
        /// <summary>
        /// StripInapplicableFilters resets HasConfigurations whenever the caller passes
        /// allowMultipleConfigurations as false, whatever the product type.
        /// </summary>
        public bool? HasDependencies { get; set; }

        // ----- Common Properties -----
        public bool? RequiresManualDownload { get; set; }
        public bool? McpDefaultEnabled { get; set; }
        public bool? Coexists { get; set; }
        public bool? InPublicCatalog { get; set; }
        public bool? IsExpired { get; set; }
        public bool? HasMissingCloudContent { get; set; }

        // ----- Patches ------
        public bool? Msi { get; set; }
        /// <summary>
        /// The three patch-format flags are independent nullable values, and nothing here stops
        /// more than one of them being true at once.
        /// </summary>
        public bool? Exe { get; set; }
        public bool? Msp { get; set; }

        // ----- Action for Patch Package -----
        public bool? UpdateOnly { get; set; }
        public bool? InstallOnly { get; set; }
        public bool? UpdateAndInstall { get; set; }

        // ----- Install Context -----
        public bool? SystemContext { get; set; }
        /// <summary>
        /// StripInapplicableFilters clears both install-context flags for the two WSUS update types
        /// and keeps them for every other type.
        /// </summary>
        public bool? UserContext { get; set; }

        // ----- Web Driver / Scripts / Configuration -----
        public bool? HasCustomName { get; set; }
        public bool? HasPreScript { get; set; }
        public bool? HasPostScript { get; set; }
        public bool? HasPredefinedScripts { get; set; }
        public bool? HasTransformFile { get; set; }
        public bool? HasAdditionalArgs { get; set; }
        public bool? HasCategories { get; set; }

        // ----- Admin Console -----
        public bool? HasConfigMgrSecurityScopes { get; set; }
        /// <summary>
        /// HasConfigMgrSecurityScopes survives StripInapplicableFilters only for the three
        /// ConfigMgr app types, and the two Intune flags after it survive only for the six Intune
        /// types.
        /// </summary>
        public bool? HasIntuneRoleScopeTags { get; set; }
        public bool? HasIntuneEsp { get; set; }

        // ----- Global Filters -----
        public bool? HasAssignments { get; set; }
        /// <summary>
        /// Despite the heading, StripInapplicableFilters treats HasAssignments and IsFeatured as
        /// Intune-only and clears them for every other product type.
        /// </summary>
        public bool? IsFeatured { get; set; }

        // ----- Self Service -----
        public bool? HasLoggingEnabled { get; set; }
        public bool? HasBlockingProcessPolicy { get; set; }
        public bool? ExcludedFromAutoEnroll { get; set; }

        // ----- Misc / advanced configuration toggles -----
        public bool? DeletesShortcut { get; set; }
        public bool? DisablesSelfUpdater { get; set; }
        public bool? HasReturnCodes { get; set; }
        /// <summary>
        /// IsMetadataOnly is kept by StripInapplicableFilters only for WSUS update types and is
        /// cleared for all others.
        /// </summary>
        public bool? IsMetadataOnly { get; set; }

        // ----- Language (catalog-level OR filter) -----
        public HashSet<string> SelectedLanguages { get; } = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        // ----- Deploy Operations ------
        public bool? RepublishProduct { get; set; }
        /// <summary>
        /// The deploy operations are ignored by HasConfigurationFiltersActive but counted by both
        /// HasFlagDependentActive and HasAnyActive.
        /// </summary>
        public bool? PublishNow { get; set; }
        public bool? RecreateDetection { get; set; }

        /// <summary>
        /// True if any tri-state filter has been activated or any language
        /// has been selected.
        /// </summary>
        public bool HasAnyActive =>
            ByEnabled.HasValue
            || IsPaused.HasValue
            || HasConfigurations.HasValue
            || HasDependencies.HasValue
            || RequiresManualDownload.HasValue
            || McpDefaultEnabled.HasValue
            || Coexists.HasValue
            || InPublicCatalog.HasValue
            || IsExpired.HasValue
            || HasMissingCloudContent.HasValue
            || Msi.HasValue
            || Exe.HasValue
            || Msp.HasValue
            || UpdateOnly.HasValue
            || InstallOnly.HasValue
            || UpdateAndInstall.HasValue
            || SystemContext.HasValue
            || UserContext.HasValue
            || HasCustomName.HasValue
            || HasPreScript.HasValue
            || HasPostScript.HasValue
            || HasPredefinedScripts.HasValue
            || HasTransformFile.HasValue
            || HasAdditionalArgs.HasValue
            || HasCategories.HasValue
            || HasConfigMgrSecurityScopes.HasValue
            || HasIntuneRoleScopeTags.HasValue
            || HasIntuneEsp.HasValue
            || HasAssignments.HasValue
            || IsFeatured.HasValue
            || HasLoggingEnabled.HasValue
            || HasBlockingProcessPolicy.HasValue
            || ExcludedFromAutoEnroll.HasValue
            || DeletesShortcut.HasValue
            || DisablesSelfUpdater.HasValue
            || HasReturnCodes.HasValue
            || IsMetadataOnly.HasValue
            || RepublishProduct.HasValue
            || PublishNow.HasValue
            || RecreateDetection.HasValue
            || SelectedLanguages.Count > 0;

        /// <summary>
        /// True when the paused filter or any of the deploy-operation
        /// filters is active.
        /// </summary>
        public bool HasFlagDependentActive =>
            IsPaused.HasValue
            || RepublishProduct.HasValue
            || PublishNow.HasValue
            || RecreateDetection.HasValue;

        /// <summary>
        /// True when any of the eighteen toggles listed below is set. The lifecycle, patch, action,
        /// install-context, language and deploy-operation filters do not count here.
        /// </summary>
        public bool HasConfigurationFiltersActive =>
            HasCustomName.HasValue
            || HasPreScript.HasValue
            || HasPostScript.HasValue
            || HasTransformFile.HasValue
            || HasAdditionalArgs.HasValue
            || HasCategories.HasValue
            || HasConfigMgrSecurityScopes.HasValue
            || HasIntuneRoleScopeTags.HasValue
            || HasIntuneEsp.HasValue
            || HasAssignments.HasValue
            || IsFeatured.HasValue
            || HasLoggingEnabled.HasValue
            || HasBlockingProcessPolicy.HasValue
            || ExcludedFromAutoEnroll.HasValue
            || DeletesShortcut.HasValue
            || DisablesSelfUpdater.HasValue
            || HasReturnCodes.HasValue
            || IsMetadataOnly.HasValue;

        /// <summary>
        /// Resets every tri-state flag to null and empties the language set, after which
        /// HasAnyActive is false. The set is cleared in place rather than replaced because the
        /// property has no setter.
        /// </summary>
        public void Clear()
        {
            // The default for bool? is null, which is the not-specified state, not false.
            ByEnabled = default;
            IsPaused = default;
            HasConfigurations = default;
            HasDependencies = default;
            RequiresManualDownload = default;
            McpDefaultEnabled = default;
            Coexists = default;
            InPublicCatalog = default;
            IsExpired = default;
            HasMissingCloudContent = default;
            Msi = default;
            Exe = default;
            Msp = default;
            UpdateOnly = default;
            InstallOnly = default;
            UpdateAndInstall = default;
            SystemContext = default;
            UserContext = default;
            HasCustomName = default;
            HasPreScript = default;
            HasPostScript = default;
            HasPredefinedScripts = default;
            HasTransformFile = default;
            HasAdditionalArgs = default;
            HasCategories = default;
            HasConfigMgrSecurityScopes = default;
            HasIntuneRoleScopeTags = default;
            HasIntuneEsp = default;
            HasAssignments = default;
            IsFeatured = default;
            HasLoggingEnabled = default;
            HasBlockingProcessPolicy = default;
            ExcludedFromAutoEnroll = default;
            DeletesShortcut = default;
            DisablesSelfUpdater = default;
            HasReturnCodes = default;
            IsMetadataOnly = default;
            RepublishProduct = default;
            PublishNow = default;
            RecreateDetection = default;
            SelectedLanguages.Clear();
        }

        /// <summary>
        /// Drop filters whose semantics don't apply to the given product type.
        /// </summary>
        public void StripInapplicableFilters(ProductType productType, bool allowMultipleConfigurations = true)
        {
            // This check runs before the product-type checks and is independent of them, so no
            // product type ever restores HasConfigurations.
            if (!allowMultipleConfigurations)
            {
                HasConfigurations = default;
            }

            // Six Intune types, three ConfigMgr app types and two WSUS update types are
            // recognised. Any other ProductType leaves all three booleans false, so it loses every
            // type-specific filter below but keeps the install-context flags.
            bool isIntune = productType == ProductType.IntuneApp
                         || productType == ProductType.IntuneUpdate
                         || productType == ProductType.IntuneCustomApp
                         || productType == ProductType.IntuneCustomUpdate
                         || productType == ProductType.IntuneWinGetApp
                         || productType == ProductType.IntuneWinGetUpdate;
            bool isPackage = productType == ProductType.ConfigMgrApp
                          || productType == ProductType.ConfigMgrCustomApp
                          || productType == ProductType.ConfigMgrWinGetApp;
            bool isUpdate = productType == ProductType.WsusUpdate
                         || productType == ProductType.WsusCustomUpdate;

            // Worked example: for ProductType.WsusUpdate, isIntune and isPackage are false, so the
            // four Intune flags and HasConfigMgrSecurityScopes are cleared. IsMetadataOnly is
            // kept, and the final block clears both install contexts.
            if (!isIntune)
            {
                HasAssignments = default;
                HasIntuneRoleScopeTags = default;
                HasIntuneEsp = default;
                IsFeatured = default;
            }
            if (!isPackage)
            {
                HasConfigMgrSecurityScopes = default;
            }
            if (!isUpdate)
            {
                IsMetadataOnly = default;
            }

            // Only update types lose the install-context flags. For an Intune app the contexts
            // survive, while HasConfigMgrSecurityScopes and IsMetadataOnly are cleared.
            if (isUpdate)
            {
                SystemContext = default;
                UserContext = default;
            }
        }

        /// <summary>
        /// Snapshot the tri-state filter state plus the multi-select
        /// languages set.
        /// </summary>
        public IReadOnlyDictionary<string, string> Capture(string createdOnProductType)
        {
            // Every property gets a key even when unset, holding the bool.ToString text ("True" or
            // "False") or an empty string for null. CreatedOnProductType is stored as passed, and
            // Apply never reads it back. Languages are joined with LanguageDelimiter in the set's
            // enumeration order, which HashSet does not fix, so two captures of equal sets can
            // produce different strings.
            var d = new Dictionary<string, string>
            {
                ["CreatedOnProductType"] = createdOnProductType,
                ["ByEnabled"] = ByEnabled?.ToString() ?? string.Empty,
                ["IsPaused"] = IsPaused?.ToString() ?? string.Empty,
                ["HasConfigurations"] = HasConfigurations?.ToString() ?? string.Empty,
                ["HasDependencies"] = HasDependencies?.ToString() ?? string.Empty,
                ["RequiresManualDownload"] = RequiresManualDownload?.ToString() ?? string.Empty,
                ["McpDefaultEnabled"] = McpDefaultEnabled?.ToString() ?? string.Empty,
                ["Coexists"] = Coexists?.ToString() ?? string.Empty,
                ["InPublicCatalog"] = InPublicCatalog?.ToString() ?? string.Empty,
                ["IsExpired"] = IsExpired?.ToString() ?? string.Empty,
                ["HasMissingCloudContent"] = HasMissingCloudContent?.ToString() ?? string.Empty,
                ["Msi"] = Msi?.ToString() ?? string.Empty,
                ["Exe"] = Exe?.ToString() ?? string.Empty,
                ["Msp"] = Msp?.ToString() ?? string.Empty,
                ["UpdateOnly"] = UpdateOnly?.ToString() ?? string.Empty,
                ["InstallOnly"] = InstallOnly?.ToString() ?? string.Empty,
                ["UpdateAndInstall"] = UpdateAndInstall?.ToString() ?? string.Empty,
                ["SystemContext"] = SystemContext?.ToString() ?? string.Empty,
                ["UserContext"] = UserContext?.ToString() ?? string.Empty,
                ["HasCustomName"] = HasCustomName?.ToString() ?? string.Empty,
                ["HasPreScript"] = HasPreScript?.ToString() ?? string.Empty,
                ["HasPostScript"] = HasPostScript?.ToString() ?? string.Empty,
                ["HasPredefinedScripts"] = HasPredefinedScripts?.ToString() ?? string.Empty,
                ["HasTransformFile"] = HasTransformFile?.ToString() ?? string.Empty,
                ["HasAdditionalArgs"] = HasAdditionalArgs?.ToString() ?? string.Empty,
                ["HasCategories"] = HasCategories?.ToString() ?? string.Empty,
                ["HasConfigMgrSecurityScopes"] = HasConfigMgrSecurityScopes?.ToString() ?? string.Empty,
                ["HasIntuneRoleScopeTags"] = HasIntuneRoleScopeTags?.ToString() ?? string.Empty,
                ["HasIntuneEsp"] = HasIntuneEsp?.ToString() ?? string.Empty,
                ["HasAssignments"] = HasAssignments?.ToString() ?? string.Empty,
                ["IsFeatured"] = IsFeatured?.ToString() ?? string.Empty,
                ["HasLoggingEnabled"] = HasLoggingEnabled?.ToString() ?? string.Empty,
                ["HasBlockingProcessPolicy"] = HasBlockingProcessPolicy?.ToString() ?? string.Empty,
                ["ExcludedFromAutoEnroll"] = ExcludedFromAutoEnroll?.ToString() ?? string.Empty,
                ["DeletesShortcut"] = DeletesShortcut?.ToString() ?? string.Empty,
                ["DisablesSelfUpdater"] = DisablesSelfUpdater?.ToString() ?? string.Empty,
                ["HasReturnCodes"] = HasReturnCodes?.ToString() ?? string.Empty,
                ["IsMetadataOnly"] = IsMetadataOnly?.ToString() ?? string.Empty,
                ["RepublishProduct"] = RepublishProduct?.ToString() ?? string.Empty,
                ["PublishNow"] = PublishNow?.ToString() ?? string.Empty,
                ["RecreateDetection"] = RecreateDetection?.ToString() ?? string.Empty,
                ["SelectedLanguages"] = SelectedLanguages.Count > 0
                    ? string.Join(LanguageDelimiter, SelectedLanguages)
                    : string.Empty
            };
            return d;
        }

        /// <summary>
        /// Apply a previously-captured criteria snapshot. Missing keys map to
        /// "not specified".
        /// </summary>
        public void Apply(IReadOnlyDictionary<string, string> v)
        {
            // Maps null or empty text to not specified. Text that bool.TryParse rejects also
            // becomes null instead of throwing, so "false" and " True " parse while "yes" or "1"
            // silently turn that filter off.
            bool? ParseNullBool(string s)
            {
                if (string.IsNullOrEmpty(s)) return null;
                return bool.TryParse(s, out var b) ? b : (bool?)null;
            }

            // A missing key yields null, which ParseNullBool then turns into not specified.
            string Get(string key) => v.TryGetValue(key, out var s) ? s : null;

            // Every property is assigned, so values are replaced rather than merged. A dictionary
            // holding only IsPaused set to "True" leaves IsPaused true and every other flag null,
            // whatever was set before.
            ByEnabled = ParseNullBool(Get("ByEnabled"));
            IsPaused = ParseNullBool(Get("IsPaused"));
            HasConfigurations = ParseNullBool(Get("HasConfigurations"));
            HasDependencies = ParseNullBool(Get("HasDependencies"));
            RequiresManualDownload = ParseNullBool(Get("RequiresManualDownload"));
            McpDefaultEnabled = ParseNullBool(Get("McpDefaultEnabled"));
            Coexists = ParseNullBool(Get("Coexists"));
            InPublicCatalog = ParseNullBool(Get("InPublicCatalog"));
            IsExpired = ParseNullBool(Get("IsExpired"));
            HasMissingCloudContent = ParseNullBool(Get("HasMissingCloudContent"));
            Msi = ParseNullBool(Get("Msi"));
            Exe = ParseNullBool(Get("Exe"));
            Msp = ParseNullBool(Get("Msp"));
            UpdateOnly = ParseNullBool(Get("UpdateOnly"));
            InstallOnly = ParseNullBool(Get("InstallOnly"));
            UpdateAndInstall = ParseNullBool(Get("UpdateAndInstall"));
            SystemContext = ParseNullBool(Get("SystemContext"));
            UserContext = ParseNullBool(Get("UserContext"));
            HasCustomName = ParseNullBool(Get("HasCustomName"));
            HasPreScript = ParseNullBool(Get("HasPreScript"));
            HasPostScript = ParseNullBool(Get("HasPostScript"));
            HasPredefinedScripts = ParseNullBool(Get("HasPredefinedScripts"));
            HasTransformFile = ParseNullBool(Get("HasTransformFile"));
            HasAdditionalArgs = ParseNullBool(Get("HasAdditionalArgs"));
            HasCategories = ParseNullBool(Get("HasCategories"));
            HasConfigMgrSecurityScopes = ParseNullBool(Get("HasConfigMgrSecurityScopes"));
            HasIntuneRoleScopeTags = ParseNullBool(Get("HasIntuneRoleScopeTags"));
            HasIntuneEsp = ParseNullBool(Get("HasIntuneEsp"));
            HasAssignments = ParseNullBool(Get("HasAssignments"));
            IsFeatured = ParseNullBool(Get("IsFeatured"));
            HasLoggingEnabled = ParseNullBool(Get("HasLoggingEnabled"));
            HasBlockingProcessPolicy = ParseNullBool(Get("HasBlockingProcessPolicy"));
            ExcludedFromAutoEnroll = ParseNullBool(Get("ExcludedFromAutoEnroll"));
            DeletesShortcut = ParseNullBool(Get("DeletesShortcut"));
            DisablesSelfUpdater = ParseNullBool(Get("DisablesSelfUpdater"));
            HasReturnCodes = ParseNullBool(Get("HasReturnCodes"));
            IsMetadataOnly = ParseNullBool(Get("IsMetadataOnly"));
            RepublishProduct = ParseNullBool(Get("RepublishProduct"));
            PublishNow = ParseNullBool(Get("PublishNow"));
            RecreateDetection = ParseNullBool(Get("RecreateDetection"));
            // The set is emptied first, so a snapshot with no language entry, or an empty one,
            // ends with no language filter.
            SelectedLanguages.Clear();
            var langBlob = Get("SelectedLanguages");
            if (!string.IsNullOrEmpty(langBlob))
            {
                // Empty pieces from doubled or trailing delimiters are dropped, each piece is
                // trimmed, and whitespace-only pieces are skipped. Because the set ignores case,
                // "en-US" and "EN-us" collapse to whichever one was added first.
                foreach (var s in langBlob.Split(new[] { LanguageDelimiter }, System.StringSplitOptions.RemoveEmptyEntries))
                {
                    var trimmed = s.Trim();
                    if (trimmed.Length > 0) SelectedLanguages.Add(trimmed);
                }
            }
        }

        /// <summary>
        /// Separates the languages inside the single SelectedLanguages string. A language name
        /// containing this character would split into two entries on Apply.
        /// </summary>
        private const string LanguageDelimiter = "\x1F";
    }
}
