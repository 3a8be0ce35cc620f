using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Reads and resets the per-source, per-type PublishNow requests that are kept through the core
    /// settings service.
    /// </summary>
    public class FlagHelper
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;

        public FlagHelper(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null)
        {
            // The settings service is required. The logger is optional, and every log call is
            // null-conditional.
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _logger = loggerFactory?.CreateInstance(nameof(FlagHelper));
        }

        /// <summary>
        /// Retrieves all product flags from the database and organizes them by PackageSource and ProductType.
        /// </summary>
        /// <returns>Dictionary grouped by PackageSource, then by ProductType, containing lists of ProductFlags.</returns>
        public Dictionary<PackageSource, Dictionary<ProductType, List<ProductFlags>>> GetFlagsGroupedBySourceAndType()
        {
            var allFlags = _coreSettingsService.GetAllProductsFlags();
            // ToDictionary throws if two groups share a key. GroupBy never makes such duplicates,
            // so a key can only be missing, never repeated.
            return allFlags
                .GroupBy(f => f.PackageSource)
                .ToDictionary(g => g.Key, g => g.GroupBy(f => f.ProductType).ToDictionary(pg => pg.Key, pg => pg.ToList()));
        }

        /// <summary>
        /// Checks if the flags for a specific PackageSource and ProductType have PublishNow set to true.
        /// </summary>
        /// <param name="flagsBySourceAndType">Dictionary of flags organized by source and type.</param>
        /// <param name="source">The package source to check.</param>
        /// <param name="productType">The product type to check.</param>
        /// <returns>True if any flag has PublishNow = true, otherwise false.</returns>
        public static bool HasPublishNowFlags(Dictionary<PackageSource, Dictionary<ProductType, List<ProductFlags>>> flagsBySourceAndType, PackageSource source, ProductType productType)
        {
            if (flagsBySourceAndType.ContainsKey(source) && flagsBySourceAndType[source].ContainsKey(productType))
            {
                return flagsBySourceAndType[source][productType].Any(f => f.PublishNow);
            }
            return false;
        }

        /// <summary>
        /// Gets the list of flags that have PublishNow set to true for a specific source and type.
        /// </summary>
        /// <param name="flagsBySourceAndType">Dictionary of flags organized by source and type.</param>
        /// <param name="source">The package source to filter by.</param>
        /// <param name="productType">The product type to filter by.</param>
        /// <returns>List of flags with PublishNow = true.</returns>
        public static List<ProductFlags> GetPublishNowFlags(Dictionary<PackageSource, Dictionary<ProductType, List<ProductFlags>>> flagsBySourceAndType, PackageSource source, ProductType productType)
        {
            if (flagsBySourceAndType.ContainsKey(source) && flagsBySourceAndType[source].ContainsKey(productType))
            {
                return flagsBySourceAndType[source][productType].Where(f => f.PublishNow).ToList();
            }
            return new List<ProductFlags>();
        }

        /// <summary>
        /// Clears all publish-now flags (sets PublishNow to false) for all product types and sources.
        /// </summary>
        public void ClearAllPublishNowFlags(IEnumerable<Guid> tenantIds = null)
        {
            // Any failure is logged and swallowed. Flags already cleared stay cleared, and the
            // flags after the failing call keep their values.
            try
            {
                _logger?.LogDebug("Clearing all PublishNow flags after sync completion.");

                // Clear flags for all product types and sources
                var wsusVelverenFlag = new PublishNowFlag(ProductType.WsusUpdate, PackageSource.VELVEREN, false, null);
                // These four pairs are the only on-premises source and type pairs cleared here. A
                // pair added to the enums but not listed here would keep its flag.
                _coreSettingsService.UpdatePublishNowFlags(wsusVelverenFlag);

                var configMgrVelverenFlag = new PublishNowFlag(ProductType.ConfigMgrApp, PackageSource.VELVEREN, false, null);
                _coreSettingsService.UpdatePublishNowFlags(configMgrVelverenFlag);

                var configMgrCustomerFlag = new PublishNowFlag(ProductType.ConfigMgrApp, PackageSource.Customer, false, null);
                _coreSettingsService.UpdatePublishNowFlags(configMgrCustomerFlag);

                var configMgrWinGetFlag = new PublishNowFlag(ProductType.ConfigMgrApp, PackageSource.WinGet, false, null);
                _coreSettingsService.UpdatePublishNowFlags(configMgrWinGetFlag);

                if (tenantIds != null)
                {
                    // For each tenant, every source is cleared for both Intune types.
                    foreach (var tenantId in tenantIds)
                    {
                        var updateFlagCloudAppsRallaTix = new PublishNowFlag(ProductType.IntuneApp, PackageSource.VELVEREN, false, tenantId);
                        _coreSettingsService.UpdatePublishNowFlags(updateFlagCloudAppsRallaTix);

                        var updateFlagCloudUpdatesRallaTix = new PublishNowFlag(ProductType.IntuneUpdate, PackageSource.VELVEREN, false, tenantId);
                        _coreSettingsService.UpdatePublishNowFlags(updateFlagCloudUpdatesRallaTix);

                        var updateFlagCloudAppsCustom = new PublishNowFlag(ProductType.IntuneApp, PackageSource.Customer, false, tenantId);
                        _coreSettingsService.UpdatePublishNowFlags(updateFlagCloudAppsCustom);

                        var updateFlagCloudUpdatesCustom = new PublishNowFlag(ProductType.IntuneUpdate, PackageSource.Customer, false, tenantId);
                        _coreSettingsService.UpdatePublishNowFlags(updateFlagCloudUpdatesCustom);

                        var updateFlagCloudAppsWinGet = new PublishNowFlag(ProductType.IntuneApp, PackageSource.WinGet, false, tenantId);
                        _coreSettingsService.UpdatePublishNowFlags(updateFlagCloudAppsWinGet);

                        var updateFlagCloudUpdatesWinGet = new PublishNowFlag(ProductType.IntuneUpdate, PackageSource.WinGet, false, tenantId);
                        _coreSettingsService.UpdatePublishNowFlags(updateFlagCloudUpdatesWinGet);
                    }
                }

                _logger?.LogDebug("All PublishNow flags have been cleared.");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while clearing PublishNow flags after sync", ex);
            }
        }

        /// <summary>
        /// Clears only the supplied processed PublishNow flags. This is used for partial/cancelled syncs
        /// so flags that were not processed are preserved for the next sync.
        /// </summary>
        public void ClearPublishNowFlags( IEnumerable<ProductFlags> processedFlags )
        {
            try
            {
                var flagsToClear = processedFlags?.Where(flag => flag != null && flag.PublishNow).ToList() ?? new List<ProductFlags>();
                _logger?.LogDebug($"Clearing {flagsToClear.Count} processed PublishNow flag(s) after partial sync completion.");

                foreach (var flag in flagsToClear)
                {
                    // Each flag is cleared through its own record, so a flag's tenant and product
                    // scope comes from the stored flag, not from a fixed list.
                    _coreSettingsService.UpdatePublishNowFlag(new PublishNowFlag(flag, false));
                }
            }
            catch ( Exception ex )
            {
                _logger?.LogException("while clearing processed PublishNow flags after partial sync", ex);
            }
        }

        /// <summary>
        /// Helper method to check if any PublishNow flag is set for all package sources and types.
        /// </summary>
        /// <returns>An object telling, for each package source and type, whether any PublishNow flag is set and which products are flagged.</returns>
        public PublishNowFlagsInfo GetAllPublishNowFlags()
        {
            var flagsBySourceAndType = GetFlagsGroupedBySourceAndType();

            // Each boolean field equals a non-empty check on its matching Flagged list from the
            // same snapshot.
            var publishNowFlags = new PublishNowFlagsInfo
            {
                // Flags check
                ConfigMgrPublic = HasPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.ConfigMgrApp),
                WsusPublic = HasPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.WsusUpdate),
                IntuneAppsPublic = HasPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.IntuneApp),
                IntuneUpdatesPublic = HasPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.IntuneUpdate),
                ConfigMgrCustomApps = HasPublishNowFlags(flagsBySourceAndType, PackageSource.Customer, ProductType.ConfigMgrApp),
                IntuneCustomApps = HasPublishNowFlags(flagsBySourceAndType, PackageSource.Customer, ProductType.IntuneApp),
                IntuneCustomUpdates = HasPublishNowFlags(flagsBySourceAndType, PackageSource.Customer, ProductType.IntuneUpdate),
                ConfigMgrWinGetApps = HasPublishNowFlags(flagsBySourceAndType, PackageSource.WinGet, ProductType.ConfigMgrApp),
                IntuneWinGetApps = HasPublishNowFlags(flagsBySourceAndType, PackageSource.WinGet, ProductType.IntuneApp),
                IntuneWinGetUpdates = HasPublishNowFlags(flagsBySourceAndType, PackageSource.WinGet, ProductType.IntuneUpdate),

                // Flagged products check for every package source and type
                WsusUpdatesFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.WsusUpdate),
                ConfigMgrAppsFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.ConfigMgrApp),
                IntuneAppsFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.IntuneApp),
                IntuneUpdatesFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.VELVEREN, ProductType.IntuneUpdate),
                ConfigMgrCustomAppsFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.Customer, ProductType.ConfigMgrApp),
                IntuneCustomAppsFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.Customer, ProductType.IntuneApp),
                IntuneCustomUpdatesFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.Customer, ProductType.IntuneUpdate),
                // For WinGet, ConfigMgr type refers to Native ConfigMgr apps, while Intune types refer to apps/updates that are deployed to Intune
                ConfigMgrWinGetAppsFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.WinGet, ProductType.ConfigMgrApp),
                IntuneWinGetAppsFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.WinGet, ProductType.IntuneApp),
                IntuneWinGetUpdatesFlagged = GetPublishNowFlags(flagsBySourceAndType, PackageSource.WinGet, ProductType.IntuneUpdate)
            };

            // The log writes counts only, not flag contents.
            _logger?.LogDebug($"GetAllPublishNowFlags results: " +
                              $"ConfigMgrPublic={publishNowFlags.ConfigMgrPublic}, WsusPublic={publishNowFlags.WsusPublic}, " +
                              $"IntuneAppsPublic={publishNowFlags.IntuneAppsPublic}, IntuneUpdatesPublic={publishNowFlags.IntuneUpdatesPublic}, " +
                              $"ConfigMgrCustomApps={publishNowFlags.ConfigMgrCustomApps}, IntuneCustomApps={publishNowFlags.IntuneCustomApps}, " +
                              $"IntuneCustomUpdates={publishNowFlags.IntuneCustomUpdates}, ConfigMgrWinGetApps={publishNowFlags.ConfigMgrWinGetApps}, " +
                              $"IntuneWinGetApps={publishNowFlags.IntuneWinGetApps}, IntuneWinGetUpdates={publishNowFlags.IntuneWinGetUpdates}");
            _logger?.LogDebug($"GetAllPublishNowFlags flagged counts: " +
                              $"WsusUpdatesFlagged={publishNowFlags.WsusUpdatesFlagged.Count}, ConfigMgrAppsFlagged={publishNowFlags.ConfigMgrAppsFlagged.Count}, " +
                              $"IntuneAppsFlagged={publishNowFlags.IntuneAppsFlagged.Count}, IntuneUpdatesFlagged={publishNowFlags.IntuneUpdatesFlagged.Count}, " +
                              $"ConfigMgrCustomAppsFlagged={publishNowFlags.ConfigMgrCustomAppsFlagged.Count}, " +
                              $"IntuneCustomAppsFlagged={publishNowFlags.IntuneCustomAppsFlagged.Count}, IntuneCustomUpdatesFlagged={publishNowFlags.IntuneCustomUpdatesFlagged.Count}, " +
                              $"ConfigMgrWinGetAppsFlagged={publishNowFlags.ConfigMgrWinGetAppsFlagged.Count}, " +
                              $"IntuneWinGetAppsFlagged={publishNowFlags.IntuneWinGetAppsFlagged.Count}, IntuneWinGetUpdatesFlagged={publishNowFlags.IntuneWinGetUpdatesFlagged.Count}");
            return publishNowFlags;
        }
    }
}
