/*
 * Works out the effective RightClickOptions for a product or a vendor by walking a priority chain.
 * For a product it checks a pending session overlay first, then a saved per-product SearchPattern,
 * then the vendor entry of the saved defaults, and finally the AllVendors entry. Product-level
 * results are merged field by field with the vendor chain in MergeVendorDefaults. A
 * blocking-process policy floor is then applied: the saved vendor or AllVendors policy, otherwise
 * Skip when the caller passes mcpDefaultEnabled. A resolved-snapshot flag on the source stops the
 * policy, logging, collections and boolean flags from being inherited. Saved patterns are indexed
 * per product type and tenant, the index is dropped whenever SettingsRevision changes, and Debug
 * traces pass through a per-instance gate that is also given that revision.
 */
using Microsoft.Extensions.Logging;
using AlroRex.Helpers;
using AlroRex.Services.Interfaces;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using System;

namespace AlroRex.Services.ProductTree
{
    public sealed class RightClickOptionsResolver : IRightClickOptionsResolver
    {
        /// <summary>
        /// Supplies CoreSettings on each resolve and SettingsRevision, which both the pattern index
        /// and the trace gate are keyed on.
        /// </summary>
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Session edits keyed by product type, tenant and a string key. The key is a product id in
        /// "D" form, a vendor name, or the literal "AllVendors". The overlay is consulted before
        /// any saved setting at every tier.
        /// </summary>
        private readonly PendingRightClickOptionsOverlay _overlay;
        /// <summary>
        /// Null when no logger factory is passed. Every logging path here tests for null before
        /// use, so leaving the factory out silently turns all RCO tracing off.
        /// </summary>
        private readonly VelverenLogger _logger;

        // Per-item tier labels used in RCO resolution trace logs.
        // Tier 1: live staged edits (highest priority).
        // Tier 2: saved product PatternConfig.
        // Tier 3: vendor-level default chain.
        private const string OverlayLevel = "1-product-overlay";
        /// <summary>
        /// Product resolutions from a saved pattern are still merged with the vendor chain, which
        /// the label's suffix records.
        /// </summary>
        private const string SavedPatternLevel = "2-saved-pattern+vendor-merge";
        /// <summary>
        /// LogProductResolution compares a level against this exact label with ordinal equality to
        /// flag "inherited nothing" resolutions. Changing the text here changes the label in both
        /// places at once.
        /// </summary>
        private const string VendorChainLevel = "3-vendor-chain";

        // Pattern lookup cache: (ProductType, TenantId) → Dictionary keyed by ProductId.
        // Invalidated on settings change (SettingsRevision).
        private readonly Dictionary<(ProductType, Guid?), Dictionary<Guid, SearchPattern>> _savedPatternLookup = new();
        /// <summary>
        /// Starting at -1 makes the first GetSavedPattern call see a mismatch and adopt the current
        /// revision, unless SettingsRevision itself is -1.
        /// </summary>
        private long _savedPatternLookupRevision = -1;

        // Deduplicates and caps the RCO trace lines of this resolver instance.
        private readonly RcoTraceGate _traceGate = new RcoTraceGate();

        /// <summary>
        /// The settings service and the overlay are required and throw ArgumentNullException when
        /// null. The logger factory is optional.
        /// </summary>
        public RightClickOptionsResolver(
            ICoreSettingsService coreSettingsService,
            PendingRightClickOptionsOverlay overlay,
            AlroRex.Factories.ILoggerFactory loggerFactory = null)
        {
            _coreSettingsService = coreSettingsService
                ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _overlay = overlay
                ?? throw new ArgumentNullException(nameof(overlay));
            // The logger is created with the class name as its instance name; with no factory,
            // _logger stays null.
            _logger = loggerFactory?.CreateInstance(nameof(RightClickOptionsResolver));
        }

        /// <summary>
        /// Resolves right-click options for a product, merging product-specific overrides
        /// with vendor defaults. Product-specific settings take priority; vendor defaults
        /// fill in gaps (InheritIntuneNamingConvention, SccmFolder, etc.).
        /// Falls back to "AllVendors" only when no vendor-specific entry exists.
        /// </summary>
        public RightClickOptions ResolveForProduct(
            ProductType productType,
            Guid? tenantId,
            Guid productId,
            string vendorName,
            bool mcpDefaultEnabled = false,
            Guid? vendorId = null)
        {
            // The overlay stores product entries under the hyphenated "D" form of the id
            // (8-4-4-4-12 hex groups), so this exact format must be used for the lookup to hit.
            string productIdText = productId.ToString("D");

            // Level 1: pending overlay (session edits during UI — highest priority)
            if (_overlay.TryGet(productType, tenantId, productIdText, out var overlayProductOptions))
            {
                // The merge and floor steps below mutate this result, so they work on the clone
                // rather than on the overlay entry.
                var result = overlayProductOptions.Clone();
                // The vendor defaults passed in are already merged with AllVendors by
                // ResolveForVendor, so one merge lets the product inherit from both tiers.
                var vendorDefaults = ResolveForVendor(productType, tenantId, vendorName, vendorId);
                // The overlay's own snapshot flag decides whether the policy, logging, collections
                // and boolean flags may be inherited.
                MergeVendorDefaults(result, vendorDefaults, result.IsResolvedSnapshot);
                // For a non-snapshot whose policy is still None after the merge, ApplyMcpFloor
                // fills it from the saved vendor or AllVendors entry, ignoring session overlays.
                // It then applies Skip if mcpDefaultEnabled.
                var withFloor = ApplyMcpFloor(result, productType, tenantId, vendorName, mcpDefaultEnabled, vendorId, result.IsResolvedSnapshot);
                LogProductResolution(OverlayLevel, productType, tenantId, productId, vendorName, vendorId, withFloor);
                return withFloor;
            }

            // Level 2: PatternConfig saved by the user (persisted product-specific settings with patches/tasks)
            var settings = _coreSettingsService.GetCoreSettings();
            SearchPattern savedPattern = GetSavedPattern(settings, productType, tenantId, productId);

            if (savedPattern != null)
            {
                // A saved pattern whose options are all at their defaults is treated as if absent,
                // and the product falls through to the vendor chain. A resolved snapshot is used
                // even when every field is default.
                if (savedPattern.IsResolvedSnapshot || SearchPatternHasCustomOptions(savedPattern))
                {
                    // Build copies the pattern's scalars and copies its lists into new lists. It
                    // sets the logon, visibility, interaction, runtime and restart Inherit* flags
                    // to true so the merge can fill those fields.
                    var result = BuildRightClickOptionsFromSearchPattern(savedPattern);
                    var vendorDefaults = ResolveForVendor(productType, tenantId, vendorName, vendorId);
                    // The pattern's snapshot flag is the same value Build copied into
                    // result.IsResolvedSnapshot.
                    MergeVendorDefaults(result, vendorDefaults, savedPattern.IsResolvedSnapshot);
                    var withFloor = ApplyMcpFloor(result, productType, tenantId, vendorName, mcpDefaultEnabled, vendorId, savedPattern.IsResolvedSnapshot);
                    LogProductResolution(SavedPatternLevel, productType, tenantId, productId, vendorName, vendorId, withFloor);
                    return withFloor;
                }
            }

            // Level 3: vendor/AllVendors default chain. Reaching this level
            // means neither an overlay edit nor a saved product pattern
            // existed.
            var resolved = ResolveForVendor(productType, tenantId, vendorName, vendorId);
            var withMcp = ApplyMcpDefaultFloor(resolved, mcpDefaultEnabled, resolved.IsResolvedSnapshot);
            // Both fields are forced here, overwriting whatever the vendor entry held. For
            // example, a vendor entry with InheritIntuneNamingConvention=false and
            // ExcludedFromAutoEnroll=true still yields true and false for the product.
            withMcp.InheritIntuneNamingConvention = true;
            withMcp.ExcludedFromAutoEnroll = false;
            LogProductResolution(VendorChainLevel, productType, tenantId, productId, vendorName, vendorId, withMcp);

            return withMcp;
        }

        /// <summary>
        /// Finds the saved search pattern for a product, using a per-(ProductType, TenantId) lookup
        /// dictionary that is invalidated when settings change (SettingsRevision).
        /// </summary>
        private SearchPattern GetSavedPattern(CoreSettings settings, ProductType productType, Guid? tenantId, Guid productId)
        {
            // The revision check runs before the lookup. Any settings change therefore discards
            // every cached (type, tenant) index at once, including those for other tenants.
            long revision = _coreSettingsService.SettingsRevision;
            if (revision != _savedPatternLookupRevision)
            {
                _savedPatternLookup.Clear();
                _savedPatternLookupRevision = revision;
            }

            var cacheKey = (productType, tenantId);
            if (!_savedPatternLookup.TryGetValue(cacheKey, out var lookup))
            {
                // The settings argument is used only when the index for this key is being built. A
                // cached index is reused without consulting it again.
                var patterns = ProductSettingsHelper.GetSearchPatternsForProductType(settings, productType, tenantId);
                // The helper's result is used directly; its Count sizes the new index.
                lookup = new Dictionary<Guid, SearchPattern>(patterns.Count);
                foreach (var sp in patterns)
                {
                    // Patterns without a ProductId are skipped. When two patterns share an id, the
                    // first in list order wins and later ones are ignored.
                    if (sp.ProductId.HasValue && !lookup.ContainsKey(sp.ProductId.Value))
                        lookup[sp.ProductId.Value] = sp;
                }
                // An empty index is cached too, so a type and tenant with no patterns are not
                // rescanned until the revision changes.
                _savedPatternLookup[cacheKey] = lookup;
            }

            return lookup.TryGetValue(productId, out var result) ? result : null;
        }

        /// <summary>
        /// Resolves right-click options for a vendor: vendor-specific defaults merged with AllVendors.
        /// </summary>
        public RightClickOptions ResolveForVendor(
            ProductType productType,
            Guid? tenantId,
            string vendorName,
            Guid? vendorId = null)
        {
            // Level 1: session overlay for vendor + AllVendors
            if (_overlay.TryGet(productType, tenantId, vendorName, out var vendorOverlay))
            {
                // A vendor overlay is still merged with AllVendors, and that tier itself prefers
                // the AllVendors overlay over saved defaults.
                var sessionAllVendors = ResolveForAllVendors(productType, tenantId);
                var merged = vendorOverlay.Clone();
                // The vendor overlay's own snapshot flag governs which AllVendors fields may flow
                // in.
                MergeVendorDefaults(merged, sessionAllVendors, vendorOverlay.IsResolvedSnapshot);
                return merged;
            }

            var settings = _coreSettingsService.GetCoreSettings();
            // When dict is null, the id lookup, the name lookup and the miss trace are all
            // skipped, and the AllVendors fallback below runs.
            var dict = GetDefaultRightClickOptionsDict(settings, productType, tenantId);
            if (dict != null)
            {
                // Prefer id-based lookup and fall back to the name key only
                // when no entry carries the caller's VendorId.
                RightClickOptions vendorOptions = null;
                // Used only in the trace key and message, to show which route found the entry.
                bool foundByVendorId = false;
                if (vendorId.HasValue)
                {
                    // FindByVendorId scans every value and returns the first match in enumeration
                    // order. A match here wins even if another entry is keyed by vendorName.
                    vendorOptions = FindByVendorId(dict, vendorId.Value);
                    foundByVendorId = vendorOptions != null;
                }
                if (vendorOptions == null)
                {
                    // When vendorId was given, any entry found by name has a VendorId different
                    // from it, since the scan found none. A null vendorName makes TryGetValue
                    // throw ArgumentNullException.
                    dict.TryGetValue(vendorName, out vendorOptions);
                }

                if (vendorOptions != null)
                {
                    // Merge with AllVendors so the vendor gets fundamental defaults even
                    // when it doesn't have its own entry for every setting
                    var allVendors = ResolveForAllVendors(productType, tenantId);
                    var vendorMerged = vendorOptions.Clone();
                    // The entry's own snapshot flag limits what AllVendors may fill in.
                    MergeVendorDefaults(vendorMerged, allVendors, vendorOptions.IsResolvedSnapshot);
                    // The trace key is built only when Debug logging is on, so string building
                    // costs nothing otherwise.
                    if (_logger != null && _logger.IsEnabled(LogLevel.Debug))
                    {
                        // The key includes the lookup route and the resolved convention and
                        // folder. The same vendor resolving to different values or by a different
                        // route therefore yields a different key.
                        string vk = "vendor-hit|" + productType.ToString() + "|" + DescribeTenant(tenantId)
                            + "|" + vendorName + "|" + DescribeGuid(vendorId)
                            + "|" + (foundByVendorId ? "id" : "name")
                            + "|" + (vendorMerged.IntuneNamingConvention ?? string.Empty)
                            + "|" + (vendorMerged.SccmFolder ?? string.Empty);
                        // The gate receives the current revision with the key. Any decision other
                        // than the two cases handled here writes nothing.
                        switch (_traceGate.ForVendor(_coreSettingsService.SettingsRevision, vk))
                        {
                            case RcoTraceDecision.Emit:
                                _logger.LogDebug(
                                    $"[RCO] Vendor '{vendorName}' ({productType}/{DescribeTenant(tenantId)}) " +
                                    $"resolved from saved defaults " +
                                    $"via {(foundByVendorId ? "vendorId" : "name")}: " +
                                    $"IntuneNamingConvention='{vendorMerged.IntuneNamingConvention}'");
                                break;
                            case RcoTraceDecision.AnnounceBudgetReached:
                                // Writes the fixed vendor-limit notice in place of this line.
                                LogVendorBudgetReached();
                                break;
                        }
                    }
                    return vendorMerged;
                }

                // Vendor-miss case.
                if (_logger != null && _logger.IsEnabled(LogLevel.Debug))
                {
                    // The miss key includes the dictionary's entry count, so the same miss after
                    // entries are added or removed gets a new key.
                    string vk = "vendor-miss|" + productType.ToString() + "|" + DescribeTenant(tenantId)
                        + "|" + vendorName + "|" + DescribeGuid(vendorId) + "|" + dict.Count.ToString();
                    // Same gate as the hit path, so hit and miss lines are decided by one vendor
                    // gate per instance.
                    switch (_traceGate.ForVendor(_coreSettingsService.SettingsRevision, vk))
                    {
                        case RcoTraceDecision.Emit:
                            _logger.LogDebug(
                                $"[RCO] Vendor '{vendorName}' ({productType}/{DescribeTenant(tenantId)}) " +
                                $"has no saved entry " +
                                $"(vendorId={DescribeGuid(vendorId)}, dictKeys={dict.Count}); " +
                                $"falling through to all-vendors");
                            break;
                        case RcoTraceDecision.AnnounceBudgetReached:
                            LogVendorBudgetReached();
                            break;
                    }
                }
            }

            // Fallback: all-vendors defaults
            var fallbackResult = ResolveForAllVendors(productType, tenantId);
            // Only this fallback forces naming-convention inheritance on. The overlay and hit
            // paths keep whatever flag their entry carries.
            fallbackResult.InheritIntuneNamingConvention = true;

            return fallbackResult;
        }

        /// <summary>
        /// Resolves the AllVendors right-click options: session overlay first, then the
        /// saved defaults, otherwise a fresh options bag.
        /// </summary>
        public RightClickOptions ResolveForAllVendors(ProductType productType, Guid? tenantId)
        {
            // The literal "AllVendors" is the key used in both the overlay and the saved
            // dictionary.
            if (_overlay.TryGet(productType, tenantId, "AllVendors", out var allVendorsOverlay))
            {
                // An AllVendors overlay replaces the saved AllVendors entry entirely; nothing is
                // merged at this tier.
                return allVendorsOverlay.Clone();
            }

            var settings = _coreSettingsService.GetCoreSettings();
            var dict = GetDefaultRightClickOptionsDict(settings, productType, tenantId);
            if (dict != null && dict.TryGetValue("AllVendors", out var allVendors))
            {
                return allVendors.Clone();
            }

            // Callers rely on a non-null result; ResolveForVendor writes
            // InheritIntuneNamingConvention on it straight away.
            return new RightClickOptions();
        }

        private void LogProductResolution(
            string level,
            ProductType productType,
            Guid? tenantId,
            Guid productId,
            string vendorName,
            Guid? vendorId,
            RightClickOptions resolved)
        {
            // Returns before any fingerprint is built when Debug is off or no logger exists.
            if (_logger == null || !_logger.IsEnabled(LogLevel.Debug))
                return;

            // Null convention and folder become empty strings, so the fingerprint and the
            // quicktrace test treat null and empty alike.
            string intuneConvention = resolved.IntuneNamingConvention ?? string.Empty;
            string sccmFolder = resolved.SccmFolder ?? string.Empty;

            // Vendor-chain resolutions that inherit neither a naming convention
            // nor an SCCM folder are flagged for the gate.
            bool quicktrace = string.Equals(level, VendorChainLevel, StringComparison.Ordinal)
                              && intuneConvention.Length == 0
                              && sccmFolder.Length == 0;
            // Fields are joined with '|' in fixed order. For example, a vendor-chain resolve with
            // no tenant, no vendor id and nothing inherited gives
            // "3-vendor-chain|<type>|no-tenant|<product id>|<vendor>|null||".
            var fingerprint = new System.Text.StringBuilder();
            fingerprint.Append(level);
            fingerprint.Append('|');
            fingerprint.Append(productType.ToString());
            fingerprint.Append('|');
            fingerprint.Append(DescribeTenant(tenantId));
            fingerprint.Append('|');
            fingerprint.Append(productId.ToString("D"));
            fingerprint.Append('|');
            fingerprint.Append(vendorName);
            fingerprint.Append('|');
            fingerprint.Append(DescribeGuid(vendorId));
            fingerprint.Append('|');
            fingerprint.Append(intuneConvention);
            fingerprint.Append('|');
            fingerprint.Append(sccmFolder);
            string fingerprintKey = fingerprint.ToString();

            // The quicktrace flag is passed alongside the key. The notice below states that only
            // "inherited nothing" lines are capped, while the gate itself decides when that point
            // is reached.
            switch (_traceGate.ForProduct(_coreSettingsService.SettingsRevision, fingerprintKey, quicktrace))
            {
                case RcoTraceDecision.Emit:
                    _logger.LogDebug(
                        $"[RCO] Product {productId:D} ({productType}/{DescribeTenant(tenantId)}) " +
                        $"resolved at level {level}: " +
                        $"vendorName='{vendorName}', vendorId={DescribeGuid(vendorId)}, " +
                        $"IntuneNamingConvention='{intuneConvention}', " +
                        $"SccmFolder='{sccmFolder}'");
                    break;
                case RcoTraceDecision.AnnounceBudgetReached:
                    // Written in place of the line when the gate reports the budget is reached;
                    // the numbers in the text are fixed constants.
                    _logger.LogDebug(
                        $"[RCO] Reached the {500}-product limit for " +
                        $"'inherited nothing' lines; further ones are suppressed until settings change. " +
                        $"Resolutions that carry a naming convention or SCCM folder are still logged, " +
                        $"as is every vendor lookup.");
                    break;
            }
        }

        /// <summary>
        /// Emits the one-time message that further vendor-resolution
        /// lines are suppressed.
        /// </summary>
        private void LogVendorBudgetReached()
        {
            // Reads the field once into a local and returns when no logger exists.
            var logger = _logger;
            if (logger == null)
                return;
            logger.LogDebug(
                $"[RCO] Reached the {2000}-entry limit for vendor lines; " +
                $"further ones are suppressed until settings change.");
        }

        /// <summary>
        /// A missing tenant prints as "no-tenant", which cannot collide with a "D"-format Guid in
        /// keys or messages.
        /// </summary>
        private static string DescribeTenant(Guid? tenantId)
            => tenantId?.ToString("D") ?? "no-tenant";

        /// <summary>
        /// A missing value prints as "null", which keeps it distinct from any real id in trace
        /// keys.
        /// </summary>
        private static string DescribeGuid(Guid? value)
            => value?.ToString("D") ?? "null";

        /// <summary>
        /// Gets the default right-click options dictionary for the given product type and tenant.
        /// Returns a dictionary keyed by vendor name (or "AllVendors").
        /// </summary>
        private static Dictionary<string, RightClickOptions> GetDefaultRightClickOptionsDict(CoreSettings settings, ProductType productType, Guid? tenantId)
        {
            // Thin pass-through. Every caller in this class handles a null dictionary.
            return ProductSettingsHelper.GetDefaultRightClickOptionsDict(settings, productType, tenantId);
        }

        /// <summary>
        /// Searches the dictionary for an entry with the specified VendorId.
        /// </summary>
        private static RightClickOptions FindByVendorId(Dictionary<string, RightClickOptions> dict, Guid vendorId)
        {
            // A linear scan over the values. If several entries share the id, whichever is
            // enumerated first is returned.
            foreach (var entry in dict.Values)
            {
                if (entry.VendorId == vendorId)
                    return entry;
            }
            return null;
        }

        /// <summary>
        /// Returns true as soon as any field differs from its default. A SearchPattern option
        /// missing from this list is ignored at level 2 whenever it is the pattern's only setting.
        /// </summary>
        private static bool SearchPatternHasCustomOptions(SearchPattern sp)
        {
            if (!string.IsNullOrEmpty(sp.AdditionalArg)) return true;
            if (!string.IsNullOrEmpty(sp.CommandLineOverride)) return true;
            if (!string.IsNullOrEmpty(sp.CabTransformFile)) return true;
            if (!string.IsNullOrEmpty(sp.CustomName)) return true;
            if (!string.IsNullOrEmpty(sp.CustomizedKillProcessList)) return true;
            if (!string.IsNullOrEmpty(sp.CustomizedSkipProcessList)) return true;
            if (!string.IsNullOrEmpty(sp.PreCommand)) return true;
            if (!string.IsNullOrEmpty(sp.PreCommandArgument)) return true;
            if (!string.IsNullOrEmpty(sp.PreCommandUninstall)) return true;
            if (!string.IsNullOrEmpty(sp.PreCommandArgumentUninstall)) return true;
            if (!string.IsNullOrEmpty(sp.PostCommand)) return true;
            if (!string.IsNullOrEmpty(sp.PostCommandArgument)) return true;
            if (!string.IsNullOrEmpty(sp.PostCommandUninstall)) return true;
            if (!string.IsNullOrEmpty(sp.PostCommandArgumentUninstall)) return true;
            if (!string.IsNullOrEmpty(sp.SccmFolder)) return true;
            if (!string.IsNullOrEmpty(sp.TransformFile)) return true;
            if (!string.IsNullOrEmpty(sp.ShortcutFileName)) return true;
            // The convention counts as custom only when inheritance is off and text is set. For
            // example, Inherit=false with text returns true; Inherit=true returns false whatever
            // the text; Inherit=false with empty text also returns false.
            bool intuneConventionSet = sp.InheritIntuneNamingConvention || string.IsNullOrEmpty(sp.IntuneNamingConvention);
            if (!intuneConventionSet) return true;
            if (sp.AbortOnPreScriptFail) return true;
            if (sp.AbortOnPreScriptFailUninstall) return true;
            if (sp.RunPreScriptBeforeSkipOrKill) return true;
            if (sp.RunPreScriptBeforeSkipOrKillUninstall) return true;
            if (sp.ExcludedFromAutoEnroll) return true;
            if (sp.IsFeatured) return true;
            if (sp.MetaData) return true;
            if (sp.SetInstallBehavior) return true;
            if (sp.EnforceIntuneAssignments) return true;
            if (sp.SccmEnforceRoleScopeTags) return true;
            if (sp.EnableSccmAppRetention.HasValue) return true;
            if (sp.SccmAppRetentionRange.HasValue) return true;
            if (sp.SccmAppRetentionRemoveAdminCategories.HasValue) return true;
            if (sp.SccmAppRetentionDeleteDeployments.HasValue) return true;
            if (sp.SccmAppUpgradeDelay.HasValue) return true;
            // None is the default policy; any other value marks the pattern as custom.
            if (sp.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None) return true;
            if (sp.EnableLogging) return true;
            if (sp.AdditionalFiles.Count > 0) return true;
            if (sp.AdditionalFolders.Count > 0) return true;
            if (sp.IntuneAssignments.Items.Count > 0) return true;
            if (sp.IntuneCategoryIDs.Count > 0) return true;
            if (sp.IntuneAppEspIDs.Count > 0) return true;
            // A role-scope tag list holding only "0" entries, or none, counts as default. For
            // example, ["0"] is not custom while ["0","5"] is, matching the tag rule used in the
            // merge.
            if (sp.IntuneAppRoleScopeTagIDs.Any(t => t != "0")) return true;
            if (sp.SccmAdminCategories.Count > 0) return true;
            if (sp.SccmUserCategories.Count > 0) return true;
            // Unlike the Intune tag list, any SCCM tag, even "0", marks the pattern as custom.
            if (sp.SccmAppRoleScopeTagIds.Any()) return true;
            if (sp.ReturnCodes.Count > 0) return true;
            if (sp.SelfUpdaterActions.Count > 0) return true;
            if (sp.DisableSelfUpdaterOverride.HasValue) return true;
            if (sp.PublishingOptionsOverride != null) return true;
            if (sp.DistributionOverride != null) return true;
            return false;
        }

        /// <summary>
        /// Maps SearchPattern names onto RightClickOptions names, several of which differ:
        /// SetInstallBehavior becomes EnableInstallBehavior, FailedInstallLogFolder becomes
        /// FailedInstallationsLogsFolder, and SccmAppRoleScopeTagIds becomes SccmRoleScopeTagIDs.
        /// </summary>
        private static RightClickOptions BuildRightClickOptionsFromSearchPattern(SearchPattern sp)
        {
            // DisableSelfUpdaterOverride falls back to true when the pattern has
            // SelfUpdaterActions but no explicit override, and stays null otherwise.
            // InheritInstallationBehavior is the inverse of SetInstallBehavior, while the other
            // Inherit* flags are fixed at true.
            var result = new RightClickOptions
            {
                IsResolvedSnapshot = sp.IsResolvedSnapshot,
                AbortOnPreScriptFail = sp.AbortOnPreScriptFail,
                AbortOnPreScriptFailUninstall = sp.AbortOnPreScriptFailUninstall,
                PreCommand = sp.PreCommand,
                PreCommandArgument = sp.PreCommandArgument,
                PreCommandUninstall = sp.PreCommandUninstall,
                PreCommandArgumentUninstall = sp.PreCommandArgumentUninstall,
                PostCommand = sp.PostCommand,
                PostCommandArgument = sp.PostCommandArgument,
                PostCommandUninstall = sp.PostCommandUninstall,
                PostCommandArgumentUninstall = sp.PostCommandArgumentUninstall,
                RunPreScriptBeforeSkipOrKill = sp.RunPreScriptBeforeSkipOrKill,
                RunPreScriptBeforeSkipOrKillUninstall = sp.RunPreScriptBeforeSkipOrKillUninstall,
                AdditionalArg = sp.AdditionalArg,
                CommandLineOverride = sp.CommandLineOverride,
                CabTransformFile = sp.CabTransformFile,
                TransformFile = sp.TransformFile,
                CustomName = sp.CustomName,
                BlockingProcessManagementPolicy = sp.BlockingProcessManagementPolicy.Clone(),
                CustomizedKillProcessList = sp.CustomizedKillProcessList,
                CustomizedSkipProcessList = sp.CustomizedSkipProcessList,
                ExcludedFromAutoEnroll = sp.ExcludedFromAutoEnroll,
                IsFeatured = sp.IsFeatured,
                MetaData = sp.MetaData,
                DisableSelfUpdaterOverride = sp.DisableSelfUpdaterOverride ?? (sp.SelfUpdaterActions.Count > 0 ? true : (bool?)null),
                IsDeleteShortCutEnabled = sp.IsDeleteShortCutEnabled,
                EnableInstallBehavior = sp.SetInstallBehavior,
                AppInstallBehavior = sp.AppInstallBehavior,
                ConfigMgrAppLogonRequirement = sp.ConfigMgrAppLogonRequirement,
                ConfigMgrAppProgramVisibility = sp.ConfigMgrAppProgramVisibility,
                ConfigMgrAppRestartBehavior = sp.ConfigMgrAppRestartBehavior,
                ConfigMgrAllowUserInteraction = sp.ConfigMgrAllowUserInteraction,
                InheritInstallationBehavior = !sp.SetInstallBehavior,
                InheritLogonRequirement = true,
                InheritProgramVisibility = true,
                InheritUserInteraction = true,
                InheritMaxRuntime = true,
                InheritEstimatedRuntime = true,
                InheritRestartBehavior = true,
                EstimatedRuntime = sp.EstimatedRuntime,
                MaxRuntime = sp.MaxRuntime,
                SccmFolder = sp.SccmFolder,
                SccmAppUpdateMode = sp.SccmAppUpdateMode,
                SccmEnforceRoleScopeTags = sp.SccmEnforceRoleScopeTags,
                EnableSccmAppRetention = sp.EnableSccmAppRetention,
                SccmAppRetentionRange = sp.SccmAppRetentionRange,
                SccmAppRetentionRemoveAdminCategories = sp.SccmAppRetentionRemoveAdminCategories,
                SccmAppRetentionDeleteDeployments = sp.SccmAppRetentionDeleteDeployments,
                SccmAppUpgradeDelay = sp.SccmAppUpgradeDelay,
                EnforceIntuneAssignments = sp.EnforceIntuneAssignments,
                IntuneNamingConvention = sp.IntuneNamingConvention,
                InheritIntuneNamingConvention = sp.InheritIntuneNamingConvention,
                PublishingOptionsOverride = sp.PublishingOptionsOverride?.Clone(),
                DistributionOverride = sp.DistributionOverride?.Clone()
            };

            // Logging fields are assigned onto the LoggingOptions object the new bag already holds
            // rather than onto a replacement.
            result.LoggingOptions.EnableLogging = sp.EnableLogging;
            result.LoggingOptions.LoggingFolder = sp.LoggingFolder;
            result.LoggingOptions.FailedInstallationsLogsFolder = sp.FailedInstallLogFolder;
            result.LoggingOptions.PrefixInstallLog = sp.PrefixInstallLog;
            result.LoggingOptions.VerboseLogging = sp.VerboseLogging;

            // Each list is copied into a new List, so later merges that replace or change the
            // bag's lists leave the saved pattern's lists as they were.
            result.AdditionalFiles = new List<string>(sp.AdditionalFiles);
            result.AdditionalFolders = new List<string>(sp.AdditionalFolders);
            result.IntuneAssignments = sp.IntuneAssignments.Clone();
            result.IntuneCategoryIDs = new List<string>(sp.IntuneCategoryIDs);
            result.IntuneAppEspIDs = new List<string>(sp.IntuneAppEspIDs);
            result.IntuneAppRoleScopeTagIds = new List<string>(sp.IntuneAppRoleScopeTagIDs);
            result.SccmAdminCategories = new List<string>(sp.SccmAdminCategories);
            result.SccmUserCategories = new List<string>(sp.SccmUserCategories);
            result.SccmRoleScopeTagIDs = new List<string>(sp.SccmAppRoleScopeTagIds);
            // Return codes are added one by one to the bag's existing collection. The items are
            // the pattern's own instances, whereas the merge clones vendor return codes.
            foreach (var rc in sp.ReturnCodes)
                result.ReturnCodes.Add(rc);

            return result;
        }

        /// <summary>
        /// Merges vendor defaults into product options. Product-specific values always win;
        /// vendor values fill in fields where the product is at its default/empty state.
        /// </summary>
        private static void MergeVendorDefaults(RightClickOptions product, RightClickOptions vendor, bool patternIsResolvedSnapshot = false)
        {
            // Intune naming convention: product inheriting defers to vendor
            if (product.InheritIntuneNamingConvention)
            {
                // Whenever the product inherits, the vendor's convention replaces any product
                // text, even when the vendor's is null. For example, product Inherit=true with
                // text and vendor null gives null.
                product.IntuneNamingConvention = vendor.IntuneNamingConvention;
                product.InheritIntuneNamingConvention = true;
            }

            // String fields: product value takes priority, fall back to vendor
            if (string.IsNullOrEmpty(product.SccmFolder))
                product.SccmFolder = vendor.SccmFolder;

            // These string fields inherit independently; null and empty both count as unset.
            if (string.IsNullOrEmpty(product.CustomName))
                product.CustomName = vendor.CustomName;

            if (string.IsNullOrEmpty(product.AdditionalArg))
                product.AdditionalArg = vendor.AdditionalArg;

            if (string.IsNullOrEmpty(product.CommandLineOverride))
                product.CommandLineOverride = vendor.CommandLineOverride;

            if (string.IsNullOrEmpty(product.TransformFile))
                product.TransformFile = vendor.TransformFile;

            if (string.IsNullOrEmpty(product.CabTransformFile))
                product.CabTransformFile = vendor.CabTransformFile;

            // Pre/post commands: if product has none, inherit vendor's
            if (string.IsNullOrEmpty(product.PreCommand) && string.IsNullOrEmpty(product.PreCommandArgument))
            {
                // The abort and run-before flags move with the vendor's pre-command only when the
                // product has neither a command nor an argument. A product with just an argument
                // keeps its own flags.
                product.PreCommand = vendor.PreCommand;
                product.PreCommandArgument = vendor.PreCommandArgument;
                product.AbortOnPreScriptFail = vendor.AbortOnPreScriptFail;
                product.RunPreScriptBeforeSkipOrKill = vendor.RunPreScriptBeforeSkipOrKill;
            }

            if (string.IsNullOrEmpty(product.PostCommand) && string.IsNullOrEmpty(product.PostCommandArgument))
            {
                // Post-command blocks carry no flags, so only the two strings move.
                product.PostCommand = vendor.PostCommand;
                product.PostCommandArgument = vendor.PostCommandArgument;
            }

            if (string.IsNullOrEmpty(product.PreCommandUninstall) && string.IsNullOrEmpty(product.PreCommandArgumentUninstall))
            {
                // The uninstall pre-command block follows the same all-or-nothing rule as the
                // install one, flags included.
                product.PreCommandUninstall = vendor.PreCommandUninstall;
                product.PreCommandArgumentUninstall = vendor.PreCommandArgumentUninstall;
                product.AbortOnPreScriptFailUninstall = vendor.AbortOnPreScriptFailUninstall;
                product.RunPreScriptBeforeSkipOrKillUninstall = vendor.RunPreScriptBeforeSkipOrKillUninstall;
            }

            if (string.IsNullOrEmpty(product.PostCommandUninstall) && string.IsNullOrEmpty(product.PostCommandArgumentUninstall))
            {
                product.PostCommandUninstall = vendor.PostCommandUninstall;
                product.PostCommandArgumentUninstall = vendor.PostCommandArgumentUninstall;
            }

            // BlockingProcessManagementPolicy (MCP): vendor-level MCP
            // defaults fall through when the product hasn't set its own
            // choice, together with the vendor's kill/skip lists where the
            // product has none. Resolved snapshots are left untouched.
            if (!patternIsResolvedSnapshot
                && product.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None
                && vendor.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                // The vendor's kill and skip lists are taken only together with its policy. When
                // the product already has a policy, or the source is a snapshot, the product's
                // lists stay as they are.
                product.BlockingProcessManagementPolicy = vendor.BlockingProcessManagementPolicy.Clone();
                if (string.IsNullOrEmpty(product.CustomizedKillProcessList))
                    product.CustomizedKillProcessList = vendor.CustomizedKillProcessList;
                if (string.IsNullOrEmpty(product.CustomizedSkipProcessList))
                    product.CustomizedSkipProcessList = vendor.CustomizedSkipProcessList;
            }

            // Installation behavior: if product isn't overriding at all, drive the whole
            // block from vendor.
            if (!product.EnableInstallBehavior
                && product.InheritInstallationBehavior
                && product.InheritLogonRequirement
                && product.InheritProgramVisibility
                && product.InheritUserInteraction
                && product.InheritRestartBehavior
                && vendor.EnableInstallBehavior)
            {
                // All-or-nothing: if EnableInstallBehavior is true or any listed Inherit* flag is
                // false, the whole product block is kept. For bags from Build, this means it
                // applies only when SetInstallBehavior was false.
                product.EnableInstallBehavior = vendor.EnableInstallBehavior;
                product.AppInstallBehavior = vendor.AppInstallBehavior;
                product.ConfigMgrAppLogonRequirement = vendor.ConfigMgrAppLogonRequirement;
                product.ConfigMgrAppProgramVisibility = vendor.ConfigMgrAppProgramVisibility;
                product.ConfigMgrAppRestartBehavior = vendor.ConfigMgrAppRestartBehavior;
                product.ConfigMgrAllowUserInteraction = vendor.ConfigMgrAllowUserInteraction;
                // The vendor's Inherit* flags are copied as well, so the product mirrors the
                // vendor's block exactly.
                product.InheritInstallationBehavior = vendor.InheritInstallationBehavior;
                product.InheritLogonRequirement = vendor.InheritLogonRequirement;
                product.InheritProgramVisibility = vendor.InheritProgramVisibility;
                product.InheritUserInteraction = vendor.InheritUserInteraction;
                product.InheritRestartBehavior = vendor.InheritRestartBehavior;
            }

            // Estimated/Max runtime: product inheriting defers to vendor
            if (product.InheritEstimatedRuntime && !vendor.InheritEstimatedRuntime)
            {
                // Taken only when the vendor holds an explicit value. For example, a product
                // inheriting and a vendor with InheritEstimatedRuntime=false gives the product the
                // vendor's runtime and turns off its own inheritance.
                product.EstimatedRuntime = vendor.EstimatedRuntime;
                product.InheritEstimatedRuntime = vendor.InheritEstimatedRuntime;
            }
            if (product.InheritMaxRuntime && !vendor.InheritMaxRuntime)
            {
                product.MaxRuntime = vendor.MaxRuntime;
                product.InheritMaxRuntime = vendor.InheritMaxRuntime;
            }

            // UpdateMode.Inherited serves as the unset marker on both sides.
            if (product.SccmAppUpdateMode == UpdateMode.Inherited && vendor.SccmAppUpdateMode != UpdateMode.Inherited)
                product.SccmAppUpdateMode = vendor.SccmAppUpdateMode;

            // Logging: product-specific wins if enabled
            if (!patternIsResolvedSnapshot && !product.LoggingOptions.EnableLogging && vendor.LoggingOptions.EnableLogging)
                product.LoggingOptions = vendor.LoggingOptions.Clone();

            // Collections: only inherit vendor's if product's is empty
            if (!patternIsResolvedSnapshot && product.IntuneAssignments.Items.Count == 0 && vendor.IntuneAssignments.Items.Count > 0)
                product.IntuneAssignments = vendor.IntuneAssignments.Clone();

            // Each list is replaced by a new copy of the vendor's, never appended to, and only
            // when the product's list is empty and the source is not a snapshot.
            if (!patternIsResolvedSnapshot && product.IntuneCategoryIDs.Count == 0 && vendor.IntuneCategoryIDs.Count > 0)
                product.IntuneCategoryIDs = new List<string>(vendor.IntuneCategoryIDs);

            if (!patternIsResolvedSnapshot && product.IntuneAppEspIDs.Count == 0 && vendor.IntuneAppEspIDs.Count > 0)
                product.IntuneAppEspIDs = new List<string>(vendor.IntuneAppEspIDs);

            // Role-scope tags: treat default-only list ("0" only or empty) as "no real value"
            bool productTagsHasValue = product.IntuneAppRoleScopeTagIds?.Any(t => t != "0") == true;
            // The ?. operator and the == true test treat a null tag list like an empty one. For
            // example, product ["0"] and vendor ["0","7"] gives the product a copy of ["0","7"].
            bool vendorTagsHasValue = vendor.IntuneAppRoleScopeTagIds?.Any(t => t != "0") == true;
            if (!patternIsResolvedSnapshot && !productTagsHasValue && vendorTagsHasValue)
                product.IntuneAppRoleScopeTagIds = new List<string>(vendor.IntuneAppRoleScopeTagIds);

            if (!patternIsResolvedSnapshot && product.SccmAdminCategories.Count == 0 && vendor.SccmAdminCategories.Count > 0)
                product.SccmAdminCategories = new List<string>(vendor.SccmAdminCategories);

            if (!patternIsResolvedSnapshot && product.SccmUserCategories.Count == 0 && vendor.SccmUserCategories.Count > 0)
                product.SccmUserCategories = new List<string>(vendor.SccmUserCategories);

            if (!patternIsResolvedSnapshot && product.SccmRoleScopeTagIDs.Count == 0 && vendor.SccmRoleScopeTagIDs.Count > 0)
                product.SccmRoleScopeTagIDs = new List<string>(vendor.SccmRoleScopeTagIDs);

            if (!patternIsResolvedSnapshot && product.AdditionalFiles.Count == 0 && vendor.AdditionalFiles.Count > 0)
                product.AdditionalFiles = new List<string>(vendor.AdditionalFiles);

            if (!patternIsResolvedSnapshot && product.AdditionalFolders.Count == 0 && vendor.AdditionalFolders.Count > 0)
                product.AdditionalFolders = new List<string>(vendor.AdditionalFolders);

            if (!patternIsResolvedSnapshot && product.ReturnCodes.Count == 0 && vendor.ReturnCodes.Count > 0)
            {
                // Each return code is cloned, so the product's list does not share entries with
                // the vendor's.
                product.ReturnCodes = vendor.ReturnCodes.Select(rc => rc.Clone()).ToList();
            }

            // Boolean flags: product explicitly set to true (can't revert to false)
            if (!patternIsResolvedSnapshot && !product.EnforceIntuneAssignments && vendor.EnforceIntuneAssignments)
                product.EnforceIntuneAssignments = true;

            // The merge can only turn these flags on: a vendor true sets a false product to true,
            // and a vendor false never clears a product true.
            if (!patternIsResolvedSnapshot && !product.SccmEnforceRoleScopeTags && vendor.SccmEnforceRoleScopeTags)
                product.SccmEnforceRoleScopeTags = true;

            if (!patternIsResolvedSnapshot && !product.IsFeatured && vendor.IsFeatured)
                product.IsFeatured = true;

            if (!patternIsResolvedSnapshot && !product.IsDeleteShortCutEnabled && vendor.IsDeleteShortCutEnabled)
                product.IsDeleteShortCutEnabled = true;

            // Nullable overrides: product inheriting (null) defers to vendor
            if (!product.DisableSelfUpdaterOverride.HasValue && vendor.DisableSelfUpdaterOverride.HasValue)
                product.DisableSelfUpdaterOverride = vendor.DisableSelfUpdaterOverride;

            // Nullable settings use null as "inherit". Unlike the flags above, they are filled
            // from the vendor even for resolved snapshots.
            if (!product.EnableSccmAppRetention.HasValue && vendor.EnableSccmAppRetention.HasValue)
                product.EnableSccmAppRetention = vendor.EnableSccmAppRetention;

            if (!product.SccmAppRetentionRange.HasValue && vendor.SccmAppRetentionRange.HasValue)
                product.SccmAppRetentionRange = vendor.SccmAppRetentionRange;

            if (!product.SccmAppRetentionRemoveAdminCategories.HasValue && vendor.SccmAppRetentionRemoveAdminCategories.HasValue)
                product.SccmAppRetentionRemoveAdminCategories = vendor.SccmAppRetentionRemoveAdminCategories;

            if (!product.SccmAppRetentionDeleteDeployments.HasValue && vendor.SccmAppRetentionDeleteDeployments.HasValue)
                product.SccmAppRetentionDeleteDeployments = vendor.SccmAppRetentionDeleteDeployments;

            if (!product.SccmAppUpgradeDelay.HasValue && vendor.SccmAppUpgradeDelay.HasValue)
                product.SccmAppUpgradeDelay = vendor.SccmAppUpgradeDelay;

            // Overrides: product null means inherit from vendor
            if (product.PublishingOptionsOverride == null && vendor.PublishingOptionsOverride != null)
                product.PublishingOptionsOverride = vendor.PublishingOptionsOverride.Clone();

            // The override objects are filled regardless of the snapshot flag and are cloned from
            // the vendor.
            if (product.DistributionOverride == null && vendor.DistributionOverride != null)
                product.DistributionOverride = vendor.DistributionOverride.Clone();
        }

        /// <summary>
        /// Applies the vendor MCP floor to a resolved right-click options bag:
        /// when the resolved BlockingProcessManagementPolicy is still Default
        /// (and the bag is not a resolved snapshot), the policy configured for
        /// the vendor or AllVendors is copied in. Afterwards the runtime MCP
        /// default is applied via <see cref="ApplyMcpDefaultFloor"/>.
        /// </summary>
        private RightClickOptions ApplyMcpFloor(
            RightClickOptions resolved,
            ProductType productType,
            Guid? tenantId,
            string vendorName,
            bool mcpDefaultEnabled = false,
            Guid? vendorId = null,
            bool patternIsResolvedSnapshot = false)
        {
            // Snapshots skip both floors, so their policy is kept as committed, even None.
            if (!patternIsResolvedSnapshot
                && resolved.BlockingProcessManagementPolicy.Policy
                    == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                // ResolveVendorMcpFloor reads saved settings only, ignoring session overlays, and
                // does no AllVendors merge. The first entry found among vendor-by-id,
                // vendor-by-name and AllVendors is used even if its policy is None.
                var vendorMcp = ResolveVendorMcpFloor(productType, tenantId, vendorName, vendorId);
                if (vendorMcp.BlockingProcessManagementPolicy.Policy
                    != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
                {
                    resolved.BlockingProcessManagementPolicy = vendorMcp.BlockingProcessManagementPolicy.Clone();
                }
            }
            // Runs after the vendor floor, so Skip applies only when neither the product, the
            // merge nor the saved floor set a policy.
            return ApplyMcpDefaultFloor(resolved, mcpDefaultEnabled, patternIsResolvedSnapshot);
        }

        /// <summary>
        /// Looks up the raw saved defaults used as the MCP floor: the vendor entry
        /// (by VendorId first, then by name), else the AllVendors entry, without
        /// merging. Returns a clone, or a fresh options bag when nothing is saved.
        /// </summary>
        public RightClickOptions ResolveVendorMcpFloor(
            ProductType productType,
            Guid? tenantId,
            string vendorName,
            Guid? vendorId = null)
        {
            // Settings are read afresh here; this path does not use the pattern index.
            var settings = _coreSettingsService.GetCoreSettings();
            var dict = GetDefaultRightClickOptionsDict(settings, productType, tenantId);

            RightClickOptions vendorOptions = null;
            if (dict != null)
            {
                // VendorId-first lookup, then the name key, then AllVendors.
                if (vendorId.HasValue)
                    vendorOptions = FindByVendorId(dict, vendorId.Value);
                if (vendorOptions == null)
                    dict.TryGetValue(vendorName, out vendorOptions);
                // AllVendors is consulted only when no vendor entry exists at all. A vendor entry
                // whose policy is None therefore hides an AllVendors policy.
                if (vendorOptions == null)
                    dict.TryGetValue("AllVendors", out vendorOptions);
            }

            // Never returns null; with nothing saved, the result holds a default policy.
            return vendorOptions?.Clone() ?? new RightClickOptions();
        }

        /// <summary>
        /// Resolves the floor bag that seeds a brand-new per-product
        /// configuration: the vendor → AllVendors chain via
        /// <see cref="ResolveForVendor"/>, with ExcludedFromAutoEnroll cleared
        /// and the vendor's blocking-process policy (or the MCP default) applied.
        /// </summary>
        public RightClickOptions ResolveFloorForNewConfiguration(
            ProductType productType,
            Guid? tenantId,
            string vendorName,
            bool mcpDefaultEnabled = false,
            Guid? vendorId = null,
            bool excludedFromAutoEnroll = false)
        {
            var resolved = ResolveForVendor(productType, tenantId, vendorName, vendorId);
            // Further changes are made to a clone of the vendor-chain result.
            var floor = resolved?.Clone() ?? new RightClickOptions();
            floor.ExcludedFromAutoEnroll = false; // no saved entry yet — never silently exclude

            // Mirror the right-click resolve-path floor: copy the
            // Vendor/AllVendors's configured MCP policy when present,
            // otherwise fall back to the MCP=ON default.
            var vendorMcp = ResolveVendorMcpFloor(productType, tenantId, vendorName, vendorId);
            // Unlike ApplyMcpFloor, the saved policy replaces whatever the vendor chain produced,
            // even a policy already set, and no snapshot flag is checked.
            if (vendorMcp.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                floor.BlockingProcessManagementPolicy = vendorMcp.BlockingProcessManagementPolicy.Clone();
            }
            else if (mcpDefaultEnabled
                    && floor.BlockingProcessManagementPolicy.Policy
                        == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                // Skip is written onto the floor's existing policy object rather than onto a new
                // one.
                floor.BlockingProcessManagementPolicy.Policy
                    = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip;
            }

            return floor;
        }

        /// <summary>
        /// Applies the MCP=ON default to a resolved right-click options bag
        /// when <paramref name="mcpDefaultEnabled"/> is set. Leaves any explicit
        /// per-product choice (anything other than
        /// <see cref="ScriptRunnerEnums.BlockingProcessMgmtPolicy.None"/>)
        /// untouched so the user's settings always win.
        /// </summary>
        /// <param name="policyIsExplicitChoice">
        /// True when the policy was already committed (e.g. a resolved snapshot);
        /// the default is then not applied.
        /// </param>
        private static RightClickOptions ApplyMcpDefaultFloor(
            RightClickOptions resolved,
            bool mcpDefaultEnabled,
            bool policyIsExplicitChoice = false)
        {
            // For example, with mcpDefaultEnabled true, no explicit choice and policy None, the
            // policy becomes Skip. Any non-None policy, or an explicit choice, is left as it is.
            if (mcpDefaultEnabled
                && !policyIsExplicitChoice
                && resolved.BlockingProcessManagementPolicy.Policy
                    == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                // Mutates the passed bag in place and returns that same instance, so callers may
                // use either reference.
                resolved.BlockingProcessManagementPolicy.Policy
                    = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip;
            }
            return resolved;
        }
    }
}
