/*
 * Copies product enablement and settings from one set of vendors and products to another, possibly
 * across deployment types (ConfigMgr, Intune, WSUS) and tenants. CopyProductsAsync drives the
 * work. For each source product it finds a target counterpart, enables it, applies the MCP default
 * blocking-process policy, merges additional configurations and, when asked, copies right-click
 * options and stored product flags. Copied options are first taken over whole, then naming
 * conventions are moved between the ConfigMgr and Intune fields, and last the fields that do not
 * fit the target type or tenant are cleared. Target products are changed in place, and flags are
 * written through the core settings service, which also backs the resolver used for vendor floors
 * and new configurations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    public class ProductCopyService : IProductCopyService
    {
        private readonly VelverenLogger _logger;
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Built in the constructor over the same settings service and logger factory with a fresh
        /// PendingRightClickOptionsOverlay. It supplies the vendor MCP floor in ApplyMcpDefault and
        /// the option floor for newly created configurations.
        /// </summary>
        private readonly IRightClickOptionsResolver _rcoResolver;

        /// <summary>
        /// The null check on coreSettingsService sits in the assignment just before the resolver is
        /// built, so a null argument throws ArgumentNullException instead of being handed to the
        /// resolver.
        /// </summary>
        public ProductCopyService(ILoggerFactory loggerFactory, ICoreSettingsService coreSettingsService)
        {
            if (loggerFactory == null)
            {
                throw new ArgumentNullException(nameof(loggerFactory));
            }

            _logger = loggerFactory.CreateInstance(nameof(ProductCopyService));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _rcoResolver = new RightClickOptionsResolver(
                coreSettingsService,
                new PendingRightClickOptionsOverlay(),
                loggerFactory);
        }

        /// <summary>
        /// Returns how many source products had their target counterpart processed. The work is
        /// synchronous and the count is wrapped with Task.FromResult, so the argument and WSUS
        /// checks throw straight to the caller rather than through the returned task. Source
        /// products with no counterpart, or whose counterpart was already claimed, are appended to
        /// notCopiedProducts when a list is given.
        /// </summary>
        public Task<int> CopyProductsAsync(
            IList<Vendor> sourceVendors,
            IList<Vendor> targetVendors,
            IList<Product> productsToEnable,
            Enums.ProductType sourceProductType,
            Enums.ProductType targetProductType,
            bool copyCustomOptions,
            Guid? targetTenantId,
            Enums.PackageSource sourcePackageSource = Enums.PackageSource.Customer,
            Enums.PackageSource targetPackageSource = Enums.PackageSource.Customer,
            Guid? sourceTenantId = null,
            IList<Product>? notCopiedProducts = null)
        {
            if (sourceVendors == null)
            {
                throw new ArgumentNullException(nameof(sourceVendors));
            }

            if (targetVendors == null)
            {
                throw new ArgumentNullException(nameof(targetVendors));
            }

            if (productsToEnable == null)
            {
                throw new ArgumentNullException(nameof(productsToEnable));
            }

            // WSUS does not support custom or external product publishing.
            // Block copy FROM custom/external TO WSUS to prevent enabling phantom products
            // whose metadata (EULAs, properties) cannot be resolved at serve time.
            bool isCustomOrExternalSource =
                sourceProductType == Enums.ProductType.ConfigMgrCustomApp ||
                sourceProductType == Enums.ProductType.IntuneCustomApp ||
                sourceProductType == Enums.ProductType.IntuneCustomUpdate ||
                sourceProductType == Enums.ProductType.ConfigMgrWinGetApp ||
                sourceProductType == Enums.ProductType.IntuneWinGetApp ||
                sourceProductType == Enums.ProductType.IntuneWinGetUpdate;

            // Only custom and WinGet source types are blocked, and only toward a WSUS target. For
            // example, IntuneWinGetApp to WsusUpdate throws here before any product is touched,
            // while IntuneApp to WsusUpdate passes.
            if (isCustomOrExternalSource && targetProductType == Enums.ProductType.WsusUpdate)
            {
                throw new InvalidOperationException(
                    $"Cannot copy custom or external products (source: {sourceProductType}) to WSUS. " +
                    $"WSUS does not support custom or external product publishing.");
            }

            _logger.LogInformation($"Starting product copy: {productsToEnable.Count} products from {sourceProductType} to {targetProductType}, CopyOptions={copyCustomOptions}");

            var copiedCount = 0;

            // Track the target product references already paired this session. Two source products
            // can resolve to the same target instance; the second one is skipped so it does not
            // overwrite the work done for the first pair.
            var copiedTargetProducts = new HashSet<Product>(ProductReferenceComparer.Instance);

            // The timer spans the whole loop and is disposed after the last product, because
            // per-product failures are caught inside the loop.
            using (_logger.StartPerfTimer("Copy Products Operation"))
            {
                foreach (var sourceProduct in productsToEnable)
                {
                    // Each product has its own try block, so an exception is logged and the loop
                    // moves on. Changes already made to the target stay in place: Enabled, the MCP
                    // policy, merged configurations and the claimed entry in copiedTargetProducts.
                    // The product is neither counted nor added to notCopiedProducts.
                    try
                    {
                        var targetProduct = FindTargetProduct(sourceProduct, targetVendors);
                        // The null test runs first, so Add never receives null, and Add returns
                        // false when the same target instance was claimed earlier. Example:
                        // sources 'Foo' and 'FOO' without ProductIds both match target 'foo'; the
                        // first is copied and the second goes to the else branch with the 'already
                        // used' warning.
                        if (targetProduct != null && copiedTargetProducts.Add(targetProduct))
                        {
                            // Enable the product
                            targetProduct.Enabled = true;

                            // Find target vendor for MCP default resolution
                            var targetVendor = FindVendorForProduct(targetProduct, targetVendors);

                            // Apply the MCP default policy
                            ApplyMcpDefault(targetProduct, targetVendor, targetProductType, targetTenantId);

                            // Copy additional product configurations (beyond the default)
                            if (sourceProduct.AdditionalConfigurations != null && sourceProduct.AdditionalConfigurations.Count > 0)
                            {
                                // Configurations are merged whether or not options are copied;
                                // copyCustomOptions only decides whether configuration options are
                                // copied or newly created configurations get a resolved floor.
                                CopyProductConfigurations(sourceProduct, targetProduct, targetVendor, sourceProductType, targetProductType, copyCustomOptions, targetTenantId, sourceTenantId);
                            }

                            // Copy custom options if requested
                            if (copyCustomOptions)
                            {
                                // Runs after ApplyMcpDefault, so the option copy is applied on top
                                // of whatever policy that step set. Flags are copied only together
                                // with options.
                                CopyProductCustomOptions(sourceProduct, targetProduct, sourceProductType, targetProductType, sourceTenantId, targetTenantId);
                                CopyProductFlags(sourceProduct, targetProduct, sourceProductType, targetProductType, sourcePackageSource, targetPackageSource, sourceTenantId, targetTenantId);
                            }
                            else
                            {
                                _logger.LogInformation($"Enabling product without copying options: {targetProduct.Name}");
                            }

                            copiedCount++;
                            _logger.LogInformation($"Successfully processed product in target: {targetProduct.Name}");
                        }
                        else
                        {
                            if (notCopiedProducts != null)
                            {
                                notCopiedProducts.Add(sourceProduct);
                            }
                            if (targetProduct == null)
                            {
                                _logger.LogWarning($"Could not find matching target product for: {sourceProduct.Name} (Vendor: {GetVendorName(sourceProduct, sourceVendors)})");
                            }
                            else
                            {
                                _logger.LogWarning($"Target product '{targetProduct.Name}' was already used for an earlier source product, so no counterpart remains for: {sourceProduct.Name} (Vendor: {GetVendorName(sourceProduct, sourceVendors)})");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger.LogError($"Error copying product: {sourceProduct.Name}", ex);
                    }
                }
            }

            _logger.LogInformation($"Product copy complete. Successfully copied: {copiedCount}/{productsToEnable.Count}");
            return Task.FromResult(copiedCount);
        }

        /// <summary>
        /// Walks every vendor's products and returns, in vendor then product order, the enabled
        /// ones whose Capability is UpdateAndInstall. Disabled products are only counted, and
        /// enabled ones with another capability are logged as skipped. An empty vendor list yields
        /// an empty result.
        /// </summary>
        public List<Product> GetSelectedInstallableProducts(IList<Vendor> vendors)
        {
            if (vendors == null)
            {
                throw new ArgumentNullException(nameof(vendors));
            }

            var selectedProducts = new List<Product>();
            int totalProducts = 0;
            int enabledProducts = 0;
            int installableProducts = 0;

            foreach (var vendor in vendors)
            {
                foreach (var product in vendor.Products)
                {
                    totalProducts++;

                    // Only include products that are enabled AND installable (not just external updates)
                    if (product.Enabled)
                    {
                        enabledProducts++;
                        _logger.LogDebug($"Found enabled product: {product.Name} (Vendor: {vendor.Name}, Capability={product.Capability})");

                        if (product.Capability == Product.Capabilities.UpdateAndInstall ||
                            product.Capability == Product.Capabilities.UpdateAndInstall)
                        {
                            installableProducts++;
                            selectedProducts.Add(product);
                            _logger.LogDebug($"  -> Including as installable");
                        }
                        else
                        {
                            _logger.LogWarning($"  -> Skipping - not installable (Capability={product.Capability})");
                        }
                    }
                }
            }

            _logger.LogInformation($"GetSelectedInstallableProducts: Total={totalProducts}, Enabled={enabledProducts}, Installable={installableProducts}, Selected={selectedProducts.Count} from {vendors.Count} vendors");
            return selectedProducts;
        }

        /// <summary>
        /// Finds the target product that matches the source product. Matches by
        /// <see cref="Product.ProductId"/> first and falls back to a case-insensitive name match.
        /// The first match in vendor order wins.
        /// </summary>
        private Product FindTargetProduct(Product sourceProduct, IList<Vendor> targetVendors)
        {
            // First try to match by ProductId
            if (sourceProduct.ProductId.HasValue)
            {
                // The ProductId pass searches every vendor before any name match is tried, so an
                // id match in a later vendor beats a name match in an earlier one. Example: source
                // (id 5, 'Foo'); vendor A has 'foo' with id 9 and vendor B has id 5; B's product
                // is returned.
                foreach (var vendor in targetVendors)
                {
                    var found = vendor.Products.FirstOrDefault(p => p.ProductId == sourceProduct.ProductId);
                    if (found != null)
                    {
                        return found;
                    }
                }
            }

            // Fall back to name matching
            foreach (var vendor in targetVendors)
            {
                // Reached when the source has no ProductId or no target shares it. Name matching
                // ignores vendor, so a same-named product of another vendor can be chosen. A null
                // result is treated by the caller as not copied.
                var found = vendor.Products.FirstOrDefault(p =>
                    string.Equals(p.Name, sourceProduct.Name, StringComparison.OrdinalIgnoreCase));
                if (found != null)
                {
                    return found;
                }
            }

            return null;
        }

        /// <summary>
        /// Groups the six Intune product types. Together with IsConfigMgr it decides which naming
        /// mapping and option cleanup apply; WsusUpdate belongs to neither group.
        /// </summary>
        private static bool IsIntune(Enums.ProductType t) =>
            t == Enums.ProductType.IntuneCustomApp
            || t == Enums.ProductType.IntuneApp
            || t == Enums.ProductType.IntuneUpdate
            || t == Enums.ProductType.IntuneWinGetApp
            || t == Enums.ProductType.IntuneWinGetUpdate
            || t == Enums.ProductType.IntuneCustomUpdate;

        private static bool IsConfigMgr(Enums.ProductType t) =>
            t == Enums.ProductType.ConfigMgrCustomApp
            || t == Enums.ProductType.ConfigMgrApp
            || t == Enums.ProductType.ConfigMgrWinGetApp;

        /// <summary>
        /// The Intune update types, a subset of IsIntune; only these targets lose their ESP profile
        /// IDs.
        /// </summary>
        private static bool IsIntuneUpdate(Enums.ProductType t) =>
            t == Enums.ProductType.IntuneUpdate
            || t == Enums.ProductType.IntuneCustomUpdate
            || t == Enums.ProductType.IntuneWinGetUpdate;

        /// <summary>
        /// Order matters here. The whole copy comes first so that the naming mapping and the
        /// per-target cleanup overwrite copied values; the other way round, the copy would restore
        /// fields that were just cleared. The first debug log reads sourceProduct.RightClickOptions
        /// directly, so the source is expected to carry options.
        /// </summary>
        private void CopyProductCustomOptions(Product sourceProduct, Product targetProduct,
            Enums.ProductType sourceProductType, Enums.ProductType targetProductType, Guid? sourceTenantId, Guid? targetTenantId)
        {
            _logger.LogDebug($"[CopyCustomOptions] {sourceProduct.Name}: source CustomName='{sourceProduct.RightClickOptions.CustomName}', source IntuneNamingConvention='{sourceProduct.RightClickOptions.IntuneNamingConvention}', " +
                $"{sourceProductType}→{targetProductType}");

            // Copy the complete RightClickOptions object
            targetProduct.CopyCustomOptions(sourceProduct);

            _logger.LogDebug($"[CopyCustomOptions] {targetProduct.Name}: after copy — CustomName='{targetProduct.RightClickOptions.CustomName}', IntuneNamingConvention='{targetProduct.RightClickOptions.IntuneNamingConvention}'");

            // In matching cross-type copy (ConfigMgr↔Intune), map the naming convention between the
            // two products' publishing paths. ConfigMgr publishes the applied naming convention
            // (the Name field, called CustomName in RightClickOptions) while Intune uses
            // IntuneNamingConvention. When copying ConfigMgr→Intune, transfer CustomName→IntuneNamingConvention
            // and clear CustomName. When copying Intune→ConfigMgr, transfer the other direction.
            ApplyNamingConventionMapping(sourceProduct, targetProduct, sourceProductType, targetProductType);

            // Uses the same type groups as the naming mapping. A target type outside all three
            // branches keeps the copied options, changed only by the mapping.
            if (IsIntune(targetProductType))
            {
                AdjustOptionsForIntune(targetProduct, targetProductType, sourceProductType, sourceTenantId, targetTenantId);
            }
            else if (IsConfigMgr(targetProductType))
            {
                AdjustOptionsForConfigMgr(targetProduct);
            }
            else if (targetProductType == Enums.ProductType.WsusUpdate)
            {
                AdjustOptionsForWsus(targetProduct);
            }
        }

        /// <summary>
        /// Maps naming convention between ConfigMgr and Intune products during cross-type copy.
        /// ConfigMgr uses the Name field (CustomName in RightClickOptions) for the published display name.
        /// Intune uses a separate IntuneNamingConvention field. When crossing product type boundaries,
        /// the naming convention is moved from the source field to the target field and the other field is cleared.
        /// </summary>
        private void ApplyNamingConventionMappingForRco(
            RightClickOptions sourceRco, RightClickOptions targetRco,
            Enums.ProductType sourceProductType, Enums.ProductType targetProductType, string targetName)
        {
            // Only the two cross-family directions change anything. ConfigMgr to ConfigMgr, Intune
            // to Intune and any copy involving WSUS leave both naming fields as copied, and a WSUS
            // target clears them later in AdjustOptionsForWsus.
            bool sourceIsConfigMgr = IsConfigMgr(sourceProductType);
            bool sourceIsIntune = IsIntune(sourceProductType);
            bool targetIsConfigMgr = IsConfigMgr(targetProductType);
            bool targetIsIntune = IsIntune(targetProductType);

            // ConfigMgr → Intune: move CustomName (Name) to IntuneNamingConvention
            if (sourceIsConfigMgr && targetIsIntune)
            {
                // Reads from the source options rather than the just-overwritten target. Example:
                // CustomName 'X' on a ConfigMgr source becomes IntuneNamingConvention 'X' on the
                // Intune target, and the target's CustomName is emptied.
                targetRco.IntuneNamingConvention = sourceRco.CustomName;
                targetRco.CustomName = string.Empty;
                _logger.LogDebug($"[NamingConvention] ConfigMgr→Intune: mapped CustomName='{sourceRco.CustomName}' to IntuneNamingConvention for {targetName}");
            }
            // Intune → ConfigMgr: move IntuneNamingConvention to CustomName (Name)
            else if (sourceIsIntune && targetIsConfigMgr)
            {
                targetRco.CustomName = sourceRco.IntuneNamingConvention;
                targetRco.IntuneNamingConvention = string.Empty;
                _logger.LogDebug($"[NamingConvention] Intune→ConfigMgr: mapped IntuneNamingConvention='{sourceRco.IntuneNamingConvention}' to CustomName for {targetName}");
            }
        }

        /// <summary>
        /// Applies the naming convention mapping to the RightClickOptions of the source and target products.
        /// </summary>
        private void ApplyNamingConventionMapping(Product sourceProduct, Product targetProduct,
            Enums.ProductType sourceProductType, Enums.ProductType targetProductType)
        {
            ApplyNamingConventionMappingForRco(
                sourceProduct.RightClickOptions, targetProduct.RightClickOptions,
                sourceProductType, targetProductType, targetProduct.Name);
        }

        /// <summary>
        /// Takes an options object rather than a product, so product options and copied
        /// configuration options share one cleanup. DistributionOverride is dropped for every
        /// Intune target.
        /// </summary>
        private void AdjustOptionsForIntune(RightClickOptions targetRco,
            Enums.ProductType targetProductType, Enums.ProductType sourceProductType,
            Guid? sourceTenantId, Guid? targetTenantId, string targetName)
        {
            targetRco.DistributionOverride = null;

            // Category IDs and scope tags are tenant-specific Intune API UUIDs.
            // Carry them only when copying from Intune within the same tenant;
            // otherwise clear to prevent API failures.
            if (!IsIntune(sourceProductType) || sourceTenantId != targetTenantId)
            {
                targetRco.IntuneCategoryIDs.Clear();
                targetRco.IntuneAppRoleScopeTagIds.Clear();
            }

            // Only an exact, case-sensitive match of this ConfigMgr-style path is rewritten; any
            // other folder, or null LoggingOptions, is left alone.
            if (targetRco.LoggingOptions?.LoggingFolder == @"C:\windows\ccm\logs\RallaTixInstallLogs")
            {
                targetRco.LoggingOptions.LoggingFolder = @"%ProgramData%\RallaTixInstallLogs";
                _logger.LogDebug($"Adjusted log path to Intune default for: {targetName}");
            }

            // ESP profile IDs are tenant-specific — always clear for Intune Update.
            // Users must re-associate ESP assignments after importing.
            if (IsIntuneUpdate(targetProductType))
            {
                // The null-conditional count makes a null or empty list a no-op, so the debug
                // message appears only when entries were removed.
                if (targetRco.IntuneAppEspIDs?.Count > 0)
                {
                    targetRco.IntuneAppEspIDs.Clear();
                    _logger.LogDebug($"Cleared ESP associations for Intune Update: {targetName}");
                }
            }
        }

        private void AdjustOptionsForIntune(Product targetProduct,
            Enums.ProductType targetProductType, Enums.ProductType sourceProductType, Guid? sourceTenantId, Guid? targetTenantId)
        {
            AdjustOptionsForIntune(targetProduct.RightClickOptions, targetProductType, sourceProductType,
                sourceTenantId, targetTenantId, targetProduct.Name);
        }

        /// <summary>
        /// Clears the Intune-only fields but keeps both naming fields and DistributionOverride, so
        /// a naming convention mapped over from Intune survives.
        /// </summary>
        private void AdjustOptionsForConfigMgr(RightClickOptions targetRco, string targetName)
        {
            targetRco.IntuneAppRoleScopeTagIds.Clear();
            targetRco.PublishingOptionsOverride = null;
            targetRco.IntuneCategoryIDs.Clear();

            _logger.LogDebug($"Cleared Intune-specific options for ConfigMgr target: {targetName}");
        }

        private void AdjustOptionsForConfigMgr(Product targetProduct)
        {
            AdjustOptionsForConfigMgr(targetProduct.RightClickOptions, targetProduct.Name);
        }

        /// <summary>
        /// The strictest cleanup. Besides what AdjustOptionsForConfigMgr clears, it empties both
        /// naming fields and DistributionOverride, discarding whatever the copy brought over.
        /// </summary>
        private void AdjustOptionsForWsus(RightClickOptions targetRco, string targetName)
        {
            targetRco.IntuneAppRoleScopeTagIds.Clear();
            targetRco.PublishingOptionsOverride = null;
            targetRco.IntuneCategoryIDs.Clear();

            // WSUS has no naming convention fields (CustomName = package naming, IntuneNamingConvention = Intune app naming).
            // Clear both.
            targetRco.CustomName = string.Empty;
            targetRco.IntuneNamingConvention = string.Empty;
            targetRco.DistributionOverride = null;

            _logger.LogDebug($"Cleared Intune-specific options and both naming conventions for WSUS target: {targetName}");
        }

        private void AdjustOptionsForWsus(Product targetProduct)
        {
            AdjustOptionsForWsus(targetProduct.RightClickOptions, targetProduct.Name);
        }

        /// <summary>
        /// Merges the source's additional configurations into the target by case-insensitive name;
        /// target configurations with no source counterpart are kept. The parameter order puts
        /// targetTenantId before sourceTenantId, unlike the other helpers, and callers must pass
        /// them in that order.
        /// </summary>
        private void CopyProductConfigurations(Product sourceProduct, Product targetProduct, Vendor targetVendor,
            Enums.ProductType sourceProductType, Enums.ProductType targetProductType,
            bool copyCustomOptions, Guid? targetTenantId, Guid? sourceTenantId)
        {
            // Only handle additional (non-default) configurations.
            if (sourceProduct.AdditionalConfigurations == null || sourceProduct.AdditionalConfigurations.Count == 0)
                return;

            // The target may have had no list; creating one here lets new configurations be added
            // below.
            targetProduct.AdditionalConfigurations ??= new List<ProductConfiguration>();

            foreach (var sourceConfig in sourceProduct.AdditionalConfigurations)
            {
                // Matching is by name only. If the target holds two names that differ only in
                // case, the first one is updated.
                var existingTargetConfig = targetProduct.AdditionalConfigurations
                    .FirstOrDefault(c => string.Equals(c.Name, sourceConfig.Name, StringComparison.OrdinalIgnoreCase));
                bool configExistedBefore = existingTargetConfig != null;

                if (existingTargetConfig == null)
                {
                    // A new configuration gets a fresh id rather than the source's, plus a new
                    // list built from cloned display entries; a null source list becomes an empty
                    // one.
                    var newConfig = new ProductConfiguration(Guid.NewGuid(), sourceConfig.Name)
                    {
                        Enabled = sourceConfig.Enabled,
                        DisplayInfoCollection = sourceConfig.DisplayInfoCollection
                            ?.Select(d => d.Clone()).ToList() ?? new List<DisplayInfo>()
                    };
                    existingTargetConfig = newConfig;
                    targetProduct.AdditionalConfigurations.Add(existingTargetConfig);
                }
                else
                {
                    // Enabled is always overwritten, but display info is replaced only when the
                    // source has entries; a null or empty source list keeps the target's.
                    existingTargetConfig.Enabled = sourceConfig.Enabled;
                    if (sourceConfig.DisplayInfoCollection?.Count > 0)
                    {
                        existingTargetConfig.DisplayInfoCollection = sourceConfig.DisplayInfoCollection
                            .Select(d => d.Clone()).ToList();
                    }
                }

                // When options are not copied or the source configuration has none, an existing
                // target configuration keeps its options untouched.
                if (copyCustomOptions && sourceConfig.RightClickOptions != null)
                {
                    // The assignment handling and cleanup below write to this copy. The naming
                    // mapping still reads the source configuration's own options.
                    var copiedRco = sourceConfig.RightClickOptions.Clone();

                    // Assignments are target-specific: clear them on a newly created configuration,
                    // keep the existing target configuration's assignments otherwise.
                    if (IsIntune(targetProductType))
                    {
                        if (configExistedBefore)
                        {
                            // The existing target configuration's assignments and enforce flag are
                            // carried onto the new options, so copying from another tenant or type
                            // does not replace them. Options missing on the target give no
                            // enforcement and an empty collection.
                            copiedRco.EnforceIntuneAssignments = existingTargetConfig.RightClickOptions?.EnforceIntuneAssignments ?? false;
                            copiedRco.IntuneAssignments = existingTargetConfig.RightClickOptions?.IntuneAssignments?.Clone()
                                ?? new MobileAppAssignmentCollection();
                        }
                        else
                        {
                            copiedRco.EnforceIntuneAssignments = false;
                            copiedRco.IntuneAssignments.Items.Clear();
                        }
                    }

                    // Cross-type naming convention mapping (mirrors product-level logic)
                    ApplyNamingConventionMappingForRco(sourceConfig.RightClickOptions, copiedRco,
                        sourceProductType, targetProductType,
                        $"{targetProduct.Name} ({existingTargetConfig.Name})");

                    // Cross-tenant/cross-type adjustments
                    if (IsIntune(targetProductType))
                    {
                        AdjustOptionsForIntune(copiedRco, targetProductType, sourceProductType,
                            sourceTenantId, targetTenantId, $"{targetProduct.Name} ({existingTargetConfig.Name})");
                    }
                    else if (targetProductType == Enums.ProductType.ConfigMgrApp)
                    {
                        // Unlike the product-level path, which tests IsConfigMgr, only
                        // ConfigMgrApp targets get the ConfigMgr cleanup here. Configurations of
                        // ConfigMgr custom and WinGet targets keep the copied Intune fields.
                        AdjustOptionsForConfigMgr(copiedRco, $"{targetProduct.Name} ({existingTargetConfig.Name})");
                    }
                    else if (targetProductType == Enums.ProductType.WsusUpdate)
                    {
                        AdjustOptionsForWsus(copiedRco, $"{targetProduct.Name} ({existingTargetConfig.Name})");
                    }

                    // Assigned only after every adjustment, so the target configuration receives
                    // the finished object in one step.
                    existingTargetConfig.RightClickOptions = copiedRco;
                }
                else if (!configExistedBefore)
                {
                    // A newly created configuration without copied options gets a resolved floor
                    // named after the configuration.
                    var resolved = _rcoResolver.ResolveFloorForNewConfiguration(
                        targetProductType, targetTenantId,
                        targetVendor?.Name ?? targetProduct.VendorName,
                        targetProduct.McpDefaultEnabled,
                        targetVendor?.VendorId ?? targetProduct.VendorId,
                        targetProduct.RightClickOptions?.ExcludedFromAutoEnroll ?? false);
                    // Both naming fields take the configuration name and inheritance is switched
                    // off, so the configuration's naming comes from its own name rather than being
                    // inherited.
                    resolved.CustomName = existingTargetConfig.Name;
                    resolved.IntuneNamingConvention = existingTargetConfig.Name;
                    resolved.InheritIntuneNamingConvention = false;
                    existingTargetConfig.RightClickOptions = resolved;
                }
            }

            // The count covers every source configuration, whether it was created new or merged
            // into an existing one.
            _logger.LogInformation($"Copied {sourceProduct.AdditionalConfigurations.Count} configuration(s) for product '{targetProduct.Name}' from {sourceProductType} to {targetProductType}");
        }

        /// <summary>
        /// Equality comparer for collecting target product references by reference identity.
        /// </summary>
        private sealed class ProductReferenceComparer : IEqualityComparer<Product>
        {
            internal static readonly ProductReferenceComparer Instance = new();

            public bool Equals(Product? x, Product? y) => ReferenceEquals(x, y);

            /// <summary>
            /// RuntimeHelpers.GetHashCode gives the identity hash and ignores any GetHashCode
            /// override on Product, which keeps hashing consistent with ReferenceEquals. Two
            /// distinct products with equal values are therefore tracked separately.
            /// </summary>
            public int GetHashCode(Product obj) => RuntimeHelpers.GetHashCode(obj);
        }

        /// <summary>
        /// Only flags set on the source are written. A paused, republish, publish-now or
        /// recreate-detection state is recreated under the target's id, type, package source and
        /// tenant. Flags set on the target but clear on the source are left as they are.
        /// </summary>
        private void CopyProductFlags(Product sourceProduct, Product targetProduct,
            Enums.ProductType sourceProductType, Enums.ProductType targetProductType,
            Enums.PackageSource sourcePackageSource, Enums.PackageSource targetPackageSource,
            Guid? sourceTenantId, Guid? targetTenantId)
        {
            // Flags are keyed by ProductId, so a pair matched by name with a missing id on either
            // side carries no flags.
            if (sourceProduct.ProductId == null || targetProduct.ProductId == null)
            {
                _logger.LogDebug($"Skipping product flag copy for '{sourceProduct.Name}': missing ProductId on source or target.");
                return;
            }

            try
            {
                // The read uses the source type, package source and tenant, any of which may
                // differ from the target's.
                var sourceFlags = _coreSettingsService.GetProductFlags(
                    sourceProductType, sourcePackageSource, sourceProduct.ProductId, sourceTenantId);
                if (sourceFlags == null)
                {
                    _logger.LogDebug($"No source flags found for '{sourceProduct.Name}' ({sourceProductType}/{sourcePackageSource}); nothing to copy.");
                    return;
                }

                var targetProductId = targetProduct.ProductId;

                // Copy PauseFlag when the source is paused
                if (sourceFlags.PauseFlag != null && sourceFlags.IsPaused)
                {
                    // Keeps the source pause timestamp, so the target counts as paused from the
                    // same moment rather than from now.
                    var targetPauseFlag = new PauseFlag(
                        targetProductId, targetProductType, targetPackageSource,
                        sourceFlags.PauseFlag.PauseTimestamp, targetTenantId, null);

                    _coreSettingsService.UpdatePauseFlag(targetPauseFlag);
                    _logger.LogDebug($"Copied PauseFlag for '{targetProduct.Name}' to {targetProductType}.");
                }

                // Copy RepublishFlag
                if (sourceFlags.RepublishFlag != null && sourceFlags.RepublishProduct)
                {
                    // The three republish settings are taken as they are from the source flag.
                    var targetRepublishFlag = new RepublishFlag(
                        targetProductId, targetProductType, targetPackageSource,
                        sourceFlags.RepublishFlag.RepublishProduct,
                        sourceFlags.RepublishFlag.RecreateAssignments,
                        sourceFlags.RepublishFlag.SupersedesOriginalUpdate,
                        targetTenantId, null);

                    _coreSettingsService.UpdateRepublishFlag(targetRepublishFlag);
                    _logger.LogDebug($"Copied RepublishFlag for '{targetProduct.Name}' to {targetProductType}.");
                }

                // Copy PublishNowFlag
                if (sourceFlags.PublishNow)
                {
                    // Written as true because the source flag is set; when the source flag is
                    // clear, nothing is written.
                    var targetPublishNowFlag = new PublishNowFlag(
                        targetProductId, targetProductType, targetPackageSource,
                        true, targetTenantId, null);

                    _coreSettingsService.UpdatePublishNowFlag(targetPublishNowFlag);
                    _logger.LogDebug($"Copied PublishNowFlag for '{targetProduct.Name}' to {targetProductType}.");
                }

                // Copy RecreateDetectionFlag
                if (sourceFlags.RecreateDetection)
                {
                    var targetRecreateDetectionFlag = new RecreateDetectionFlag(
                        targetProductId, targetProductType, targetPackageSource,
                        true, targetTenantId, null);

                    _coreSettingsService.UpdateRecreateDetectionFlag(targetRecreateDetectionFlag);
                    _logger.LogDebug($"Copied RecreateDetectionFlag for '{targetProduct.Name}' to {targetProductType}.");
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and not rethrown. Flags written before the failure stay, and
                // the caller still counts the product as copied.
                _logger.LogError($"Error copying product flags for: {sourceProduct.Name}", ex);
            }
        }

        /// <summary>
        /// Used only for warning text. It matches through Products.Contains, so the result depends
        /// on Product equality, and it returns 'Unknown' when the product is in none of the given
        /// vendors.
        /// </summary>
        private string GetVendorName(Product product, IList<Vendor> vendors)
        {
            foreach (var vendor in vendors)
            {
                if (vendor.Products.Contains(product))
                {
                    return vendor.Name;
                }
            }
            return "Unknown";
        }

        /// <summary>
        /// Applies the MCP default to a product with McpDefaultEnabled: a product still on the
        /// default (Proceed) policy is switched to Skip, unless the vendor floor already names a
        /// blocking policy, the vendor explicitly selected Proceed, or the product's options are a
        /// resolved snapshot.
        /// </summary>
        private void ApplyMcpDefault(Product product, Vendor? vendor, Enums.ProductType targetProductType, Guid? targetTenantId)
        {
            // Products without McpDefaultEnabled are never changed.
            if (product == null || !product.McpDefaultEnabled)
                return;

            // Without a vendor, the vendor policy stays None and no snapshot is assumed, so the
            // decision falls to the product's own options.
            var blockItems = evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None;

            bool catalogExcluded = false;
            TordeNia.RightClickOptions? vendorSeedRco = null;
            if (vendor != null)
            {
                vendorSeedRco = _rcoResolver.ResolveVendorMcpFloor(
                    targetProductType, targetTenantId,
                    vendor.Name, vendor.VendorId);
                blockItems = vendorSeedRco.BlockingProcessManagementPolicy?.Policy
                    ?? evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None;
                // IsResolvedSnapshot on the vendor floor marks a vendor policy resolved from the
                // snapshot tier. It is kept in catalogExcluded and tested below.
                catalogExcluded = vendorSeedRco.IsResolvedSnapshot;
            }

            // A vendor policy of Notify or Kill already blocks, so the product is left as it is.
            if (blockItems == evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify ||
                blockItems == evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill)
                return;

            // Only skip when the vendor floor came from the snapshot tier ("Selected").
            // A defaults-tier vendor Proceed defers to the product default below.
            if (catalogExcluded && blockItems == evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                _logger.LogDebug($"Skipping MCP default for '{product.Name}': vendor '{vendor?.Name}' explicitly selected 'Perform the installation'.");
                return;
            }

            var productRco = product.RightClickOptions;
            var productPolicy = productRco?.BlockingProcessManagementPolicy?.Policy
                ?? evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None;

            // Preserve an explicitly resolved product policy.
            if (productRco?.IsResolvedSnapshot == true)
            {
                _logger.LogDebug($"Preserving explicit MCP policy '{productPolicy}' on '{product.Name}' (resolved snapshot; McpDefaultEnabled=true, vendorDefault={blockItems}).");
                return;
            }

            // Only a product still on None becomes Skip; one already on Skip, Notify or Kill is
            // unchanged. Example: the vendor floor is not a snapshot and has None, and the product
            // options are not a snapshot and have None, so the policy becomes Skip.
            if (productPolicy == evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                _logger.LogInformation($"Applying MCP default (Skip) to '{product.Name}' (McpDefaultEnabled=true, vendorDefault={blockItems}).");
                product.RightClickOptions.BlockingProcessManagementPolicy.Policy =
                    evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip;
            }
        }

        /// <summary>
        /// Prefers the vendor whose VendorId equals the product's, then the vendor whose product
        /// list contains it. It returns null when neither matches, and both callers handle a null
        /// vendor.
        /// </summary>
        private static TordeNia.Vendor? FindVendorForProduct(Product product, IList<Vendor> vendors)
        {
            if (product.VendorId.HasValue)
            {
                var byId = vendors.FirstOrDefault(v => v.VendorId == product.VendorId);
                if (byId != null) return byId;
            }
            return vendors.FirstOrDefault(v => v.Products.Contains(product));
        }
    }
}
