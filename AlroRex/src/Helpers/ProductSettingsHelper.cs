using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Intune;
using ProductType = PelbeFen.Enums.ProductType;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Shared utility for mapping ProductType values to the correct SearchPattern collection
    /// from CoreSettings.
    /// </summary>
    public static class ProductSettingsHelper
    {
        /// <summary>
        /// Returns the SearchPattern collection that corresponds to a given ProductType,
        /// pulled from the appropriate CoreSettings property.
        ///
        /// NOTE: This returns the live reference from CoreSettings. Callers must NOT modify
        /// the returned collection.
        /// </summary>
        /// <param name="settings">The loaded CoreSettings instance</param>
        /// <param name="productType">The product type to look up</param>
        /// <returns>
        /// The matching SearchPattern list, or an empty list if productType is Unknown 
        /// or an unrecognized value.
        /// </returns>
        public static List<SearchPattern> GetSearchPatternsForProductType(CoreSettings settings, ProductType productType, Guid? tenantId = null)
        {
            // Null settings give a fresh empty list rather than a live settings list, so writes to
            // it are lost silently.
            if (settings == null)
                return new List<SearchPattern>();

            switch (productType)
            {
                case ProductType.ConfigMgrApp:
                    // A missing settings list becomes a new empty list each call; adding to it
                    // does not update the settings.
                    return settings.InstallableApplications ?? new List<SearchPattern>();

                case ProductType.ConfigMgrCustomApp:
                    return settings.CustomInstallableApplications ?? new List<SearchPattern>();

                case ProductType.ConfigMgrWinGetApp:
                    return settings.WinGetInstallableApplications ?? new List<SearchPattern>();

                case ProductType.WsusUpdate:
                    return settings.UpdatableApplications ?? new List<SearchPattern>();

                case ProductType.WsusCustomUpdate:
                    return settings.CustomUpdatableApplications ?? new List<SearchPattern>();

                case ProductType.IntuneApp:
                    // Intune types are per tenant and need tenantId; without it or with an unknown
                    // tenant an empty list comes back.
                    return GetIntuneTenantSearchPatterns(settings, tenantId, t => t.EnabledApplications);

                case ProductType.IntuneCustomApp:
                    return GetIntuneTenantSearchPatterns(settings, tenantId, t => t.EnabledCustomApplications);

                case ProductType.IntuneWinGetApp:
                    return GetIntuneTenantSearchPatterns(settings, tenantId, t => t.EnabledWinGetApplications);

                case ProductType.IntuneUpdate:
                    return GetIntuneTenantSearchPatterns(settings, tenantId, t => t.EnabledUpdates);

                case ProductType.IntuneCustomUpdate:
                    return GetIntuneTenantSearchPatterns(settings, tenantId, t => t.EnabledCustomUpdates);

                case ProductType.IntuneWinGetUpdate:
                    return GetIntuneTenantSearchPatterns(settings, tenantId, t => t.EnabledWinGetUpdates);

                default:
                    return new List<SearchPattern>();
            }
        }

        private static List<SearchPattern> GetIntuneTenantSearchPatterns(CoreSettings settings, Guid? tenantId, Func<Tenant, List<SearchPattern>> collectionSelector)
        {
            // No tenant id means no tenant scope, so nothing is returned rather than a list from
            // some other tenant.
            if (!tenantId.HasValue)
                return new List<SearchPattern>();

            // Takes the first tenant with the matching Id; duplicates after it are ignored.
            var tenant = settings.IntuneTenants?.FirstOrDefault(t => t.Id == tenantId.Value);
            if (tenant == null)
                return new List<SearchPattern>();

            return collectionSelector(tenant) ?? new List<SearchPattern>();
        }

        /// <summary>
        /// Builds a HashSet of product IDs that are enabled (not excluded from auto-enroll)
        /// and have no config associated.
        /// </summary>
        /// <param name="searchPatterns">The SearchPattern list to analyze</param>
        /// <returns>A HashSet of product IDs where ExcludedFromAutoEnroll is false and ConfigId is null</returns>
        public static HashSet<Guid> GetEnabledProductIds(List<SearchPattern> searchPatterns)
        {
            if (searchPatterns == null)
                return new HashSet<Guid>();

            // Duplicate product ids collapse into one entry; patterns without a ProductId are
            // skipped even if enabled.
            return new HashSet<Guid>(
                searchPatterns
                    .Where(p => !p.ExcludedFromAutoEnroll && p.ProductId.HasValue && !p.ConfigId.HasValue)
                    .Select(p => p.ProductId.Value)
            );
        }

        /// <summary>
        /// Gets the DefaultRightClickOptionsDict from CoreSettings for the given product type.
        /// WSUS returns DefaultRightClickOptionsForWsus, SCCM returns DefaultRightClickOptionsForSccm,
        /// Intune returns the matching tenant-specific dictionary, others return null.
        /// </summary>
        public static Dictionary<string, RightClickOptions> GetDefaultRightClickOptionsDict(CoreSettings settings, ProductType productType, Guid? tenantId)
        {
            // Unlike GetSearchPatternsForProductType, settings is not null-checked here, so a null
            // settings throws for known product types.
            switch (productType)
            {
                // Both WSUS catalogs share one options dictionary, whereas SCCM product and custom
                // catalogs use separate ones.
                case ProductType.WsusUpdate:
                case ProductType.WsusCustomUpdate:
                    return settings.DefaultRightClickOptionsForWsus;
                case ProductType.ConfigMgrApp:
                    return settings.DefaultRightClickOptionsForSccm;
                case ProductType.ConfigMgrCustomApp:
                    return settings.DefaultRightClickOptionsForCustomSccm;
                case ProductType.ConfigMgrWinGetApp:
                    return settings.DefaultRightClickOptionsForWinGetSccm;
                case ProductType.IntuneApp:
                    // Yields null when tenantId is missing or the tenant is not configured, so
                    // callers must handle null.
                    return FindTenant(settings, tenantId)?.DefaultRightClickOptionsForIntuneApps;
                case ProductType.IntuneCustomApp:
                    return FindTenant(settings, tenantId)?.DefaultRightClickOptionsForCustomIntuneApps;
                case ProductType.IntuneWinGetApp:
                    return FindTenant(settings, tenantId)?.DefaultRightClickOptionsForWinGetIntuneApps;
                case ProductType.IntuneUpdate:
                    return FindTenant(settings, tenantId)?.DefaultRightClickOptionsForIntuneUpdates;
                case ProductType.IntuneCustomUpdate:
                    return FindTenant(settings, tenantId)?.DefaultRightClickOptionsForCustomIntuneUpdates;
                case ProductType.IntuneWinGetUpdate:
                    return FindTenant(settings, tenantId)?.DefaultRightClickOptionsForWinGetIntuneUpdates;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns null for a missing id or unknown tenant; with duplicate ids the first match
        /// wins.
        /// </summary>
        public static Tenant FindTenant(CoreSettings settings, Guid? tenantId)
        {
            if (!tenantId.HasValue)
                return null;
            return settings.IntuneTenants?.FirstOrDefault(t => t.Id == tenantId.Value);
        }
    }
}
