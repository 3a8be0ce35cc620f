using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;

namespace AlroRex.Services.ProductTree
{
    /// <summary>
    /// Builds a unified ProductFilterIndex from multiple vendor lists representing all product types.
    /// Used by the Settings page which needs to aggregate what-if overlays across WSUS, ConfigMgr,
    /// IntuneApp, and IntuneUpdate vendors into a single search index.
    /// </summary>
    public class ProductFilterIndexBuilder
    {
        /// <summary>
        /// Tracks which ProductType categories each product GUID is associated with.
        /// IntuneCatalog vendors are merged into the UI as part of WSUS and ConfigMgr (they have
        /// PublishType flags), so they're indexed as both WSUS and ConfigMgr for edit tracking.
        /// </summary>
        private readonly Dictionary<Guid, HashSet<ProductType>> _productTypeMembership = new();

        /// <summary>
        /// Builds a unified index from multiple vendor lists representing all product types.
        /// IMPORTANT: Pass vendors WITH what-if overlays already applied.
        /// Uses HashSet overlays to determine search-time state (enabled, disabled, paused).
        /// </summary>
        public ProductFilterIndex BuildUnified(
            IList<Vendor> wsusVendors,
            IList<Vendor> configMgrVendors,
            IList<Vendor> intuneAppVendors,
            IList<Vendor> intuneUpdateVendors,
            HashSet<Guid> enabledProductIds,
            HashSet<Guid> pausedProductIds)
        {
            // The seen-set is local to this call, but _productTypeMembership belongs to the
            // builder and is not reset here, so repeated calls on one instance add to the same
            // membership map.
            var index = new ProductFilterIndex();
            var indexedProducts = new HashSet<Guid>();

            // Order matters: the first list that holds a product supplies its index entry. A
            // product in both WSUS and IntuneApp is indexed from its WSUS Product object, with
            // that object's properties and right-click options.
            ProcessVendorList(index, wsusVendors, ProductType.WsusUpdate, enabledProductIds, pausedProductIds, indexedProducts);
            ProcessVendorList(index, configMgrVendors, ProductType.ConfigMgrApp, enabledProductIds, pausedProductIds, indexedProducts);
            ProcessVendorList(index, intuneAppVendors, ProductType.IntuneApp, enabledProductIds, pausedProductIds, indexedProducts);
            ProcessVendorList(index, intuneUpdateVendors, ProductType.IntuneUpdate, enabledProductIds, pausedProductIds, indexedProducts);

            // Unlike Build, no running total is kept here; the count is left to the index.
            index.FinalizeProductCount();
            return index;
        }

        /// <summary>
        /// Indexes one vendor list's products, skipping any product already indexed by
        /// an earlier list (e.g., IntuneApp products that are actually WSUS/ConfigMgr capable).
        /// Also registers each product in _productTypeMembership for edit state tracking.
        /// </summary>
        private void ProcessVendorList(
            ProductFilterIndex index,
            IList<Vendor> vendors,
            ProductType productType,
            HashSet<Guid> enabledProductIds,
            HashSet<Guid> pausedProductIds,
            HashSet<Guid> indexedProducts)
        {
            // A null list counts as empty, so callers can pass null for product types they lack.
            if (vendors == null)
                return;

            foreach (var vendor in vendors)
            {
                foreach (var product in vendor.Products)
                {
                    // Products without an id are neither tracked, indexed nor counted.
                    if (!product.ProductId.HasValue)
                        continue;

                    var productId = product.ProductId.Value;

                    // Track which types this product exists in (even if already indexed)
                    if (!_productTypeMembership.TryGetValue(productId, out var types))
                    {
                        types = new HashSet<ProductType>();
                        _productTypeMembership[productId] = types;
                    }
                    // Membership is recorded before the duplicate check. A product seen under WSUS
                    // and then IntuneApp ends with {WSUS, IntuneApp}, although it is indexed only
                    // once.
                    types.Add(productType);

                    // Skip if already indexed (prevents IntuneApp duplicates of WSUS products)
                    if (indexedProducts.Contains(productId))
                        continue;

                    // Enabled and Disabled are not exclusive. Configurations count here whatever
                    // the caller allows, unlike Build. A product missing from enabledProductIds
                    // but with one configuration where Enabled is true lands in both sets. Null
                    // configuration entries count as neither enabled nor disabled.
                    indexedProducts.Add(productId);

                    // Enabled/Disabled go into universal sets
                    if (enabledProductIds.Contains(productId)
                        || (product.AdditionalConfigurations?.Any(c => c?.Enabled ?? false) ?? false))
                        index.AddEnabled(productId);

                    if (!enabledProductIds.Contains(productId)
                        || (product.AdditionalConfigurations?.Any(c => c?.Enabled == false) ?? false))
                        index.AddDisabled(productId);

                    if (pausedProductIds?.Contains(productId) == true)
                        index.AddPaused(productId);

                    // No allowMultipleConfigurations is passed, so the unified index never fills
                    // HasConfigurations.
                    IndexProductProperties(index, product, productId);

                    // Index right-click options
                    IndexRightClickOptions(index, product.RightClickOptions, productId);
                }
            }
        }

        /// <summary>
        /// Builds a filter index from multiple vendor lists.
        /// IMPORTANT: Pass vendors WITH what-if overlays already applied.
        /// Uses HashSet overlays to determine search-time state (enabled, disabled, paused, etc.).
        /// </summary>
        public ProductFilterIndex Build(
            IList<Vendor> vendors,
            HashSet<Guid> enabledProductIds,
            ICoreSettingsService coreSettingsService,
            ProductType productType,
            Guid? tenant = null,
            Func<Guid, RightClickOptions> liveRightClickOptionsProvider = null,
            bool allowMultipleConfigurations = false,
            Func<Guid, Guid, RightClickOptions> liveConfigurationRightClickOptionsProvider = null)
        {
            // Only products with an id are counted.
            var index = new ProductFilterIndex();
            var totalProducts = 0;

            // Index product flag overlays (paused, republish, publish now, recreate detection)
            var productFlags = coreSettingsService.GetAllProductsFlags()
                .Where(p => p.ProductType == productType && p.TenantId == tenant && p.ObjectId != null)
                .ToList();

            // Flags are indexed apart from the vendor lists. A paused product missing from vendors
            // still appears in the Paused set. A null tenant matches only flags whose TenantId is
            // null.
            foreach (var flags in productFlags)
            {
                // The Where clause above dropped null ObjectIds, so the null-forgiving Value is
                // safe to read here.
                var productId = flags.ObjectId!.Value;
                if (flags.IsPaused)
                    index.AddPaused(productId);
                if (flags.RepublishProduct)
                    index.AddRepublish(productId);
                if (flags.PublishNow)
                    index.AddPublishNow(productId);
                if (flags.RecreateDetection)
                    index.AddRecreateDetection(productId);
            }

            foreach (var vendor in vendors)
            {
                foreach (var product in vendor.Products)
                {
                    if (!product.ProductId.HasValue)
                        continue;

                    var productId = product.ProductId.Value;
                    // Every occurrence with an id is counted, including a product repeated under
                    // another vendor.
                    totalProducts++;

                    IndexProductProperties(index, product, productId, allowMultipleConfigurations);

                    // Enabled/Disabled go into universal sets, not per-tab.
                    // Matches the sets loaded at page init via GetAllEnabledAndDisabledProductIds.
                    if (enabledProductIds.Contains(product.ProductId.Value)
                        || (allowMultipleConfigurations && product.AdditionalConfigurations?.Any(c => c?.Enabled ?? false) == true))
                        index.AddEnabled(productId);

                    // Configuration state affects Enabled/Disabled only when multiple
                    // configurations are allowed. As in BuildUnified, one product can land in both
                    // sets.
                    if (!enabledProductIds.Contains(product.ProductId.Value)
                        || (allowMultipleConfigurations && product.AdditionalConfigurations?.Any(c => c?.Enabled == false) == true))
                        index.AddDisabled(productId);

                    // When a live provider is given, its result replaces the stored options
                    // completely. If it returns null, no option buckets are indexed for the
                    // product, with no fallback to product.RightClickOptions.
                    var rightClickOptions = liveRightClickOptionsProvider != null
                        ? liveRightClickOptionsProvider(productId)
                        : product.RightClickOptions;
                    IndexRightClickOptions(index, rightClickOptions, productId);

                    if (allowMultipleConfigurations && product.AdditionalConfigurations != null)
                    {
                        foreach (var config in product.AdditionalConfigurations)
                        {
                            if (config == null)
                                continue;
                            // Per-configuration options fall back to the stored value when the
                            // provider is missing or returns null. They are indexed under the
                            // product id, so a product matches an option filter if any of its
                            // configurations sets that option.
                            var configOptions = liveConfigurationRightClickOptionsProvider?.Invoke(productId, config.ConfigId)
                                ?? config.RightClickOptions;
                            if (configOptions != null)
                                IndexRightClickOptions(index, configOptions, productId);
                        }
                    }
                }
            }

            index.SetProductCount(totalProducts);

            return index;
        }

        /// <summary>
        /// Enum values outside the listed cases add nothing. InstallationBehavior.Any puts the
        /// product in both context sets. Language is added for every product, including null or
        /// empty values.
        /// </summary>
        private void IndexProductProperties(
            ProductFilterIndex index,
            Product product,
            Guid productId,
            bool allowMultipleConfigurations = false)
        {
            // Installer type
            switch (product.InstallerType)
            {
                case Product.InstallerTypeOptions.MSI:
                    index.AddMsi(productId);
                    break;
                case Product.InstallerTypeOptions.MSP:
                    index.AddMsp(productId);
                    break;
                case Product.InstallerTypeOptions.EXE:
                    index.AddExe(productId);
                    break;
            }

            // Capability
            switch (product.Capability)
            {
                case Product.Capabilities.Update:
                    index.AddUpdateOnly(productId);
                    break;
                case Product.Capabilities.Install:
                    index.AddInstallOnly(productId);
                    break;
                case Product.Capabilities.UpdateAndInstall:
                    index.AddUpdateAndInstall(productId);
                    break;
            }

            // Installation behavior
            switch (product.InstallationBehavior)
            {
                case evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.System:
                    index.AddSystemContext(productId);
                    break;
                case evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.User:
                    index.AddUserContext(productId);
                    break;
                case evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.Any:
                    index.AddSystemContext(productId);
                    index.AddUserContext(productId);
                    break;
            }

            // Predefined scripts
            if (!string.IsNullOrEmpty(product.RecommendedPreScriptPath) ||
                !string.IsNullOrEmpty(product.RecommendedPostScriptPath) ||
                !string.IsNullOrEmpty(product.RequiredPreScriptPath) ||
                !string.IsNullOrEmpty(product.RequiredPostScriptPath))
            {
                index.AddPredefinedScripts(productId);
            }

            // Return codes
            if (product.ReturnCodes?.Count > 0)
                index.AddReturnCodes(productId);

            // Language
            index.AddLanguage(productId, product.Language);

            // HasConfigurations is filled only for callers that allow multiple configurations.
            if (allowMultipleConfigurations)
            {
                // Has configurations
                if (product.AdditionalConfigurations?.Count > 0)
                    index.AddHasConfigurations(productId);
            }

            // Has dependencies
            if (product.DependencyIds?.Count > 0)
                index.AddHasDependencies(productId);

            // Requires manual download
            if (product.RequiresManualDownload)
                index.AddRequiresManualDownload(productId);

            // MCP default enabled
            if (product.McpDefaultEnabled)
                index.AddMcpDefaultEnabled(productId);

            // Coexists
            if (product.Coexists)
                index.AddCoexists(productId);

            // Public Catalog visibility
            if (product.InPublicCatalog)
                index.AddInPublicCatalog(productId);

            // IsExpired -> Expired tab (ProductIsExpired filter key)
            if (product.IsExpired)
                index.AddIsExpired(productId);

            // HasMissingCloudContent -> Needs Content tab.
            if (product.HasMissingCloudContent)
                index.AddHasMissingCloudContent(productId);
        }

        /// <summary>
        /// Buckets are independent and additive. The same product can pass through here several
        /// times (product options and then each configuration), and any pass that sets a bucket
        /// puts the product in it. AddReturnCodes is shared with the product-level check, so both
        /// feed one bucket.
        /// </summary>
        private void IndexRightClickOptions(ProductFilterIndex index, RightClickOptions options, Guid productId)
        {
            // Null options add nothing.
            if (options == null)
                return;

            // Custom name (SCCM naming rules, App includes custom naming)
            if (!string.IsNullOrEmpty(options.CustomName) || !string.IsNullOrEmpty(options.IntuneNamingConvention))
                index.AddCustomName(productId);

            // Pre-post scripts (Pre Command + Pre Uninstall Command combined)
            if (!string.IsNullOrEmpty(options.PreCommand) || !string.IsNullOrEmpty(options.PreCommandUninstall))
                index.AddPreScript(productId);

            // Install and uninstall post commands share one bucket, like the pre commands above.
            if (!string.IsNullOrEmpty(options.PostCommand) || !string.IsNullOrEmpty(options.PostCommandUninstall))
                index.AddPostScript(productId);

            // Transform file (single bucket — includes CAB transforms)
            if (!string.IsNullOrEmpty(options.TransformFile) || !string.IsNullOrEmpty(options.CabTransformFile))
                index.AddTransformFile(productId);

            // Additional arguments
            if (!string.IsNullOrEmpty(options.AdditionalArg))
                index.AddAdditionalArgs(productId);

            // Categories
            if (options.SccmAdminCategories?.Count > 0 ||
                options.SccmUserCategories?.Count > 0 ||
                options.IntuneCategoryIDs?.Count > 0)
                index.AddCategories(productId);

            // Security scopes (ConfigMgr SMS00UNA is the default "unassigned" value, not an actual scope)
            if (options.SccmRoleScopeTagIDs?.Any(r => r != "SMS00UNA") == true)
                index.AddConfigMgrSecurityScopes(productId);

            // Scope Tags (Intune 0 is the default "unassigned" value)
            if (options.IntuneAppRoleScopeTagIds?.Any(t => t != "0") == true)
                index.AddIntuneRoleScopeTags(productId);

            // ESP
            if (options.IntuneAppEspIDs?.Count > 0)
                index.AddIntuneEsp(productId);

            // Intune assignments
            if (options.IntuneAssignments?.Items?.Count > 0)
                index.AddAssignments(productId);

            // HasCustomOptions
            if (options.HasCustomOptions())
                index.AddPersonalized(productId);

            // Featured
            if (options.IsFeatured)
                index.AddFeatured(productId);

            // Logging enabled
            if (options.LoggingOptions?.EnableLogging == true)
                index.AddLoggingEnabled(productId);

            // BlockingProcessPolicy (when policy is configured)
            if (options.BlockingProcessManagementPolicy != null &&
                options.BlockingProcessManagementPolicy.Policy != evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
                index.AddBlockingProcessPolicy(productId);

            if (options.ExcludedFromAutoEnroll)
                index.AddExcludedFromAutoEnroll(productId);

            // Delete shortcut
            if (options.IsDeleteShortCutEnabled)
                index.AddDeletesShortcut(productId);

            // Disable self-updater enforcement
            if (options.IsDisableSelfUpdaterEnabled)
                index.AddDisablesSelfUpdater(productId);

            // Return codes (SCCM success codes for install/uninstall)
            if (options.ReturnCodes?.Count > 0)
                index.AddReturnCodes(productId);

            // Packaged but not published
            if (options.MetaData)
                index.AddMetadataOnly(productId);
        }
    }
}
