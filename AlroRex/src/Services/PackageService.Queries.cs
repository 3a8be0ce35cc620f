/*
 * Answers read-side queries for the package service by combining the settings snapshot from
 * `_coreSettingsService` with the service's package caches and catalog. `GetSelectiveSyncProducts`
 * turns publish-now product flags into display rows across WSUS, ConfigMgr and per-tenant Intune
 * lists. Both `GetPackages` overloads funnel through `ExpandPackagesForConfigurations`, which
 * emits one package per matching search pattern and reassigns `MatchingSearchPattern` on the
 * package objects it is given. `GetSupersedenceChains` projects catalog SDPs into supersedence
 * chains, and both filter-index overloads hand back one shared index.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using System.Runtime.ExceptionServices;
using Microsoft.Extensions.Hosting;
using AlroRex.Helpers;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using AlroRex.Settings;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    public partial class PackageService : BaseBackgroundService, IPackageService
    {
        /// <summary>
        /// Builds one display row per product whose flag is set to publish now, matched against the
        /// product lists of the same core settings read. Rows come out in this order: WSUS, custom
        /// WSUS, ConfigMgr, custom ConfigMgr, WinGet ConfigMgr, then Intune apps and Intune
        /// updates, each grouped by tenant and source.
        /// </summary>
        public List<SelectiveSyncDisplay> GetSelectiveSyncProducts()
        {
            // Fetch flags once and derive all sets from the same snapshot.
            var productFlags = _coreSettingsService.GetAllProductsFlags().Where(pf => pf.PublishNow).ToList();

            var coreSettings = _coreSettingsService.GetCoreSettings();
            // PublishNow is already applied to productFlags, so this predicate only checks type
            // and source. Any flag it matches must carry an ObjectId, or the .Value calls below
            // throw.
            Func<ProductFlags, bool> publishNowFilter(ProductType pt, PackageSource ps) =>
                pf => pf.ProductType == pt && pf.PackageSource == ps;

            var wsusIds            = productFlags.Where(publishNowFilter(ProductType.WsusUpdate,      PackageSource.VELVEREN)).Select(p => p.ObjectId!.Value).ToList();
            var customWsusIds      = productFlags.Where(publishNowFilter(ProductType.WsusUpdate,      PackageSource.Customer)).Select(p => p.ObjectId!.Value).ToList();
            var configMgrIds       = productFlags.Where(publishNowFilter(ProductType.ConfigMgrApp, PackageSource.VELVEREN)).Select(p => p.ObjectId!.Value).ToList();
            var customConfigMgrIds = productFlags.Where(publishNowFilter(ProductType.ConfigMgrApp, PackageSource.Customer)).Select(p => p.ObjectId!.Value).ToList();
            var winGetConfigMgrIds = productFlags.Where(publishNowFilter(ProductType.ConfigMgrApp, PackageSource.WinGet)).Select(p => p.ObjectId!.Value).ToList();

            // WSUS and ConfigMgr rows match on ProductId alone, ignoring ConfigId, so every
            // configuration of a flagged product yields a row. A missing ProductId is replaced by
            // Guid.Empty only so Contains has a value to test.
            var result = coreSettings.UpdatableApplications
                .Where(sp => wsusIds.Contains(sp.ProductId ?? Guid.Empty))
                .Select(sp => new SelectiveSyncDisplay(sp.Product, ProductType.WsusUpdate, null))
                .ToList();
            // Custom WSUS rows keep the plain WsusUpdate type; only the ConfigMgr and Intune lists
            // get distinct custom and WinGet types.
            result.AddRange(coreSettings.CustomUpdatableApplications
                .Where(sp => customWsusIds.Contains(sp.ProductId ?? Guid.Empty))
                .Select(sp => new SelectiveSyncDisplay(sp.Product, ProductType.WsusUpdate, null)));

            result.AddRange(coreSettings.InstallableApplications
                .Where(sp => configMgrIds.Contains(sp.ProductId ?? Guid.Empty))
                .Select(sp => new SelectiveSyncDisplay(sp.Product, ProductType.ConfigMgrApp, null)));
            result.AddRange(coreSettings.CustomInstallableApplications
                .Where(sp => customConfigMgrIds.Contains(sp.ProductId ?? Guid.Empty))
                .Select(sp => new SelectiveSyncDisplay(sp.Product, ProductType.ConfigMgrCustomApp, null)));
            result.AddRange(coreSettings.WinGetInstallableApplications
                .Where(sp => winGetConfigMgrIds.Contains(sp.ProductId ?? Guid.Empty))
                .Select(sp => new SelectiveSyncDisplay(sp.Product, ProductType.ConfigMgrWinGetApp, null)));

            // Group Intune flags by (TenantId, PackageSource)
            var intuneAppGroups = productFlags
            .Where(pf => pf.ProductType == ProductType.IntuneApp
                      && pf.TenantId.HasValue
                      && pf.ObjectId.HasValue)
            .GroupBy(pf => (TenantId: pf.TenantId!.Value, source: pf.PackageSource));

            // Only flags typed IntuneUpdate are taken here, as IntuneApp above; the source in the
            // group key, not the flag type, later picks the custom or WinGet list.
            var intuneUpdateGroups = productFlags
                .Where(pf => pf.ProductType == ProductType.IntuneUpdate
                          && pf.TenantId.HasValue
                          && pf.ObjectId.HasValue)
                .GroupBy(pf => (TenantId: pf.TenantId!.Value, source: pf.PackageSource));
            

            foreach (var intuneAppGroup in intuneAppGroups)
            {
                var (tenantId, packageSource) = intuneAppGroup.Key;

                // Flags naming a tenant that is absent from the settings produce no rows.
                var tenant = coreSettings.IntuneTenants.FirstOrDefault(t => t.Id == tenantId);
                if (tenant == null) continue;

                var tenantName = tenant.AuthenticationSettings.FriendlyName ?? string.Empty;
                // Unlike the ConfigMgr lists, Intune matching uses both product and configuration;
                // a flag with a null ConfigId only matches a pattern whose ConfigId is also null.
                var flaggedIds = new HashSet<(Guid appId, Guid? configId)>(
                    intuneAppGroup.Select(pf => (pf.ObjectId!.Value, pf.ConfigId)));

                // WinGet and Customer each have their own list; any other source, including
                // VELVEREN, falls back to the standard enabled applications. Example: a flag
                // (tenant T, Customer, product P, config C) looks in T's EnabledCustomApplications
                // for P with C and yields an IntuneCustomApp row labelled with T's friendly name.
                var appConfigs    = packageSource == PackageSource.WinGet ? tenant.EnabledWinGetApplications :
                                    packageSource == PackageSource.Customer   ? tenant.EnabledCustomApplications :
                                                                              tenant.EnabledApplications;

                var appProductType = packageSource == PackageSource.WinGet ? ProductType.IntuneWinGetApp :
                                     packageSource == PackageSource.Customer   ? ProductType.IntuneCustomApp :
                                                                               ProductType.IntuneApp;

                result.AddRange(appConfigs
                    .Where(sp => sp.ProductId.HasValue && flaggedIds.Contains((sp.ProductId.Value, sp.ConfigId)))
                    .Select(sp => new SelectiveSyncDisplay(sp.Product, appProductType, tenantName)));
            }

            foreach (var intuneUpdateGroup in intuneUpdateGroups)
            {
                var (tenantId, packageSource) = intuneUpdateGroup.Key;

                var tenant = coreSettings.IntuneTenants.FirstOrDefault(t => t.Id == tenantId);
                if (tenant == null) continue;

                var tenantName = tenant.AuthenticationSettings.FriendlyName ?? string.Empty;
                // Same product-plus-configuration match as for apps, against the tenant's update
                // lists.
                var flaggedIds = new HashSet<(Guid pkgId, Guid? configId)>(
                    intuneUpdateGroup.Select(pf => (pf.ObjectId!.Value, pf.ConfigId)));

                // Source picks the update list the same way as for apps: WinGet, Customer,
                // otherwise the standard enabled updates.
                var updateConfigs    = packageSource == PackageSource.WinGet ? tenant.EnabledWinGetUpdates :
                                       packageSource == PackageSource.Customer   ? tenant.EnabledCustomUpdates :
                                                                                 tenant.EnabledUpdates;

                var updateProductType = packageSource == PackageSource.WinGet ? ProductType.IntuneWinGetUpdate :
                                        packageSource == PackageSource.Customer   ? ProductType.IntuneCustomUpdate :
                                                                                  ProductType.IntuneUpdate;

                result.AddRange(updateConfigs
                    .Where(sp => sp.ProductId.HasValue && flaggedIds.Contains((sp.ProductId.Value, sp.ConfigId)))
                    .Select(sp => new SelectiveSyncDisplay(sp.Product, updateProductType, tenantName)));
            }
            return result;
        }

        /// <summary>
        /// Returns cached packages for one product type, expanded into one entry per usable
        /// search-pattern configuration of the current settings. Custom and WinGet types throw
        /// NotImplementedException before any other check.
        /// </summary>
        public List<Package> GetPackages(ProductType productType, string environmentId = "")
        {
            var coreSettings = _coreSettingsService.GetCoreSettings();

            // Custom and WinGet packages are not served here
            if (productType is ProductType.ConfigMgrCustomApp
                            or ProductType.IntuneCustomApp or ProductType.IntuneCustomUpdate
                            or ProductType.ConfigMgrWinGetApp or ProductType.IntuneWinGetApp
                            or ProductType.IntuneWinGetUpdate)
                throw new NotImplementedException($"GetPackages is not supported for product type '{productType}'. Custom and WinGet packages are managed separately.");

            // Read once per call; when false, patterns with a ConfigId are dropped during
            // expansion.
            var enableMultipleConfigurations = IsMultipleConfigurationsEnabled();
            switch (productType)
            {
                case ProductType.WsusUpdate:
                    return ExpandPackagesForConfigurations(_wsusPackages, coreSettings.UpdatableApplications, enableMultipleConfigurations);

                case ProductType.ConfigMgrApp:
                    return ExpandPackagesForConfigurations(_configMgrPackages, coreSettings.InstallableApplications, enableMultipleConfigurations);

                case ProductType.IntuneApp:
                {
                    // Intune types need environmentId to parse as a non-empty Guid; the default
                    // empty string therefore throws ArgumentException here.
                    if (string.IsNullOrWhiteSpace(environmentId) ||
                        !Guid.TryParse(environmentId, out var intuneAppEnvironmentId) ||
                        intuneAppEnvironmentId == Guid.Empty)
                    {
                        throw new ArgumentException("Invalid environment ID", nameof(environmentId));
                    }

                    // A tenant with no cached packages leaves the out value null, which yields an
                    // empty list rather than an error.
                    _intuneAppPackages.TryGetValue(intuneAppEnvironmentId, out var intuneAppPackages);
                    if (intuneAppPackages == null)
                        return new List<Package>();

                    // Cached packages for a tenant no longer in the settings are not returned.
                    var intuneAppTenant = coreSettings.IntuneTenants.FirstOrDefault(t => t.Id == intuneAppEnvironmentId);
                    if (intuneAppTenant == null)
                        return new List<Package>();

                    return ExpandPackagesForConfigurations(intuneAppPackages, intuneAppTenant.EnabledApplications, enableMultipleConfigurations);
                }

                case ProductType.IntuneUpdate:
                {
                    if (string.IsNullOrWhiteSpace(environmentId) ||
                        !Guid.TryParse(environmentId, out var intuneUpdateEnvironmentId) ||
                        intuneUpdateEnvironmentId == Guid.Empty)
                    {
                        throw new ArgumentException("Invalid environment ID", nameof(environmentId));
                    }

                    _intuneUpdatePackages.TryGetValue(intuneUpdateEnvironmentId, out var intuneUpdatePackages);
                    if (intuneUpdatePackages == null)
                        return new List<Package>();

                    var intuneUpdateTenant = coreSettings.IntuneTenants.FirstOrDefault(t => t.Id == intuneUpdateEnvironmentId);
                    if (intuneUpdateTenant == null)
                        return new List<Package>();

                    return ExpandPackagesForConfigurations(intuneUpdatePackages, intuneUpdateTenant.EnabledUpdates, enableMultipleConfigurations);
                }

                case ProductType.Unknown:
                    throw new ArgumentException("ProductType cannot be Unknown", nameof(productType));

                default:
                    throw new ArgumentOutOfRangeException(nameof(productType), productType, null);
            }
        }

        /// <summary>
        /// Runs the unfiltered overload, so its exceptions and empty results carry through, then
        /// keeps packages whose expanded pattern equals some flag on both ObjectId and ConfigId.
        /// Flags are not checked for PublishNow here, and two null ConfigIds count as equal.
        /// </summary>
        public List<Package> GetPackages(ProductType productType, List<ProductFlags> productFlags, string environmentId = "")
        {
            var allPackages = GetPackages(productType, environmentId);

            // Filter packages based on product flags
            return allPackages.Where(package => 
                productFlags.Any(pf => pf.ObjectId == package.MatchingSearchPattern.ProductId && 
                                       pf.ConfigId == package.MatchingSearchPattern.ConfigId)).ToList();
        }


        /// <summary>
        /// Turns cached packages into one entry per enabled search pattern of the same product, so
        /// a product with two configurations yields two packages sharing one SDP. The first match
        /// is written onto the passed-in package object itself, so that object keeps the new
        /// pattern after the call.
        /// </summary>
        internal static List<Package> ExpandPackagesForConfigurations(
            IEnumerable<Package>      cachedPackages,
            IReadOnlyCollection<SearchPattern> candidateSearchPatterns,
            bool                      allowMultipleConfigurations = false)
        {
            // Both inputs are deduplicated first, so repeated SDPs or repeated patterns never add
            // extra rows.
            var expanded = new List<Package>();

            // Deduplicate SDP packages by PackageId — the same SDP can appear multiple times if
            // multiple search patterns matched the same publication name in this enrichment cycle.
            var uniquePackages = cachedPackages
                .GroupBy(p => p.Sdp.PackageId)
                .Select(g => g.First())
                .ToList();

            // Deduplicate search patterns by (ProductId, ConfigId) — search pattern files can be
            // duplicated across sources, and without this, each copy would emit its own package row.
            // Also skip patterns whose configuration is disabled — they have no usable value.
            var uniqueSearchPatterns = candidateSearchPatterns
                .Where(sp => !sp.ExcludedFromAutoEnroll)
                .Where(sp => allowMultipleConfigurations || !sp.ConfigId.HasValue)
                .Where(sp => !sp.ConfigId.HasValue || sp.ConfigurationEnabled)
                .GroupBy(sp => (sp.ProductId, sp.ConfigId))
                .Select(g => g.First())
                .ToList();

            // Each package is compared only against patterns of its own ProductId; a pattern's
            // ConfigId decides which copy it lands on.
            foreach (var package in uniquePackages)
            {
                var matchingPatterns = uniqueSearchPatterns
                    .Where(sp => sp.ProductId == package.MatchingSearchPattern.ProductId)
                    .ToList();

                // Example: multi-config off and the product's only pattern has ConfigId 1, so that
                // pattern was filtered out; the package survives only if its own pattern has no
                // ConfigId.
                if (matchingPatterns.Count == 0)
                {
                    // No UI search patterns match this package — only keep it if multiple configs
                    // is enabled (package already has a DetectionScript) or it's a no-config product
                    if (allowMultipleConfigurations || !package.MatchingSearchPattern.ConfigId.HasValue)
                        expanded.Add(package);
                }
                else
                {
                    // Apply first matching search pattern to the original package; create copies for the rest
                    package.MatchingSearchPattern = matchingPatterns[0];
                    // Reusing the original for the first match keeps the count equal to the number
                    // of matching patterns, not one more.
                    expanded.Add(package);

                    for (var i = 1; i < matchingPatterns.Count; i++)
                    {
                        // Example: patterns A (no config) and B (config 1) with multi-config on
                        // give the original with A plus this copy with B. Besides the constructor
                        // arguments, only CacheDownload and CatalogCreationDate are carried onto
                        // the copy.
                        expanded.Add(new Package(package.Sdp, matchingPatterns[i], package.Source)
                        {
                            CacheDownload       = package.CacheDownload,
                            CatalogCreationDate = package.CatalogCreationDate
                        });
                    }
                }
            }

            return expanded;
        }

        /// <summary>
        /// Among the expanded packages sharing one SDP, prefers the one with no configuration,
        /// otherwise the first in sequence order; returns null when none share the id.
        /// </summary>
        internal static Package? SelectDefaultConfigurationPackage(IEnumerable<Package> packages, Guid packageId)
        {
            var matchingPackages = packages.Where(p => p.Sdp.PackageId == packageId).ToList();
            return
                matchingPackages.FirstOrDefault(p => p.MatchingSearchPattern.ConfigId == null) ??
                matchingPackages.FirstOrDefault();
        }

        public Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo> GetSupersedenceChains()
        {
            try
            {
                // Reads every SDP in the catalog, keeping only its id, title and superseded list
                // for chain building.
                var sdps = _velverenCatalogService.SdpForAll
                    .Select(sdp => new ConfigMgrDuplicateHelper.SdpSupersedenceInfo
                    {
                        UpdateId = sdp.PackageId,
                        Title = sdp.Title,
                        SupersededPackages = sdp.SupersededPackages
                    })
                    .ToList();

                // Chain building is delegated to the helper; it also receives the service logger.
                return ConfigMgrDuplicateHelper.BuildSupersedenceChains(sdps, _baseBackgroundServiceLogger);
            }
            catch (Exception ex)
            {
                // Any failure, whether in reading the catalog or building chains, is logged and
                // turned into an empty dictionary, so callers see no chains rather than an
                // exception.
                _baseBackgroundServiceLogger.LogException("while building supersedence chains", ex);
                return new Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>();
            }
        }

        /// <summary>
        /// Both overloads ignore their arguments and return the same shared index for every product
        /// type and environment.
        /// </summary>
        public ProductFilterIndex GetProductFilterIndex(ProductType productType)
            => _unifiedFilterIndex;

        public ProductFilterIndex GetProductFilterIndex(ProductType productType, string environmentId)
            => _unifiedFilterIndex;
    }
}
