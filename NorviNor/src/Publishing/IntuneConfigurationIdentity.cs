using System;
using AlroRex.Repositories.Interfaces;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Publishing.Intune
{
    /// <summary>
    /// Each configuration of a product is published as an app of its own: its seed package id is
    /// the catalog package id combined with the configuration id (the package id itself without a
    /// configuration), so the notes of a published app tell which configuration it belongs to.
    /// </summary>
    public static class IntuneConfigurationIdentityResolver
    {
        public static Guid ResolveSeedPackageId(Guid packageId, Guid? configId)
        {
            if (!configId.HasValue)
            {
                return packageId;
            }

            byte[] package = packageId.ToByteArray();
            byte[] config = configId.Value.ToByteArray();
            for (int i = 0; i < package.Length; i++)
            {
                package[i] ^= config[i];
            }

            return new Guid(package);
        }

        /// <summary>True when a published app is the given superseded package in the same configuration.</summary>
        public static bool IsSupersededMatch(Guid supersededPackageId, Guid? configId, Guid publishedPackageId) =>
            ResolveSeedPackageId(supersededPackageId, configId) == publishedPackageId;
    }

    /// <summary>Records the Intune app published for a product configuration of a tenant.</summary>
    public static class IntuneConfigurationTrackingWriter
    {
        public static bool TryTrackIntuneConfigurationIdentity(IProductConfigurationTrackingRepository repository, Package package, ProductType productType,
            string appId, Guid tenantId, VelverenLogger logger)
        {
            Guid? scopeId = package?.MatchingSearchPattern?.ConfigId;
            Guid? productId = package?.MatchingSearchPattern?.ProductId;
            if (repository == null || string.IsNullOrEmpty(appId) || !scopeId.HasValue || !productId.HasValue)
            {
                return false;
            }

            try
            {
                bool isUpdate = productType == ProductType.IntuneUpdate;
                return repository.AtomicUpdate(scopeId.Value, tenantId, entry =>
                {
                    entry = entry ?? new ProductConfigurationTrackingEntry
                    {
                        ScopeId = scopeId.Value,
                        ProductId = productId.Value,
                        ProductType = productType,
                        PackageSource = package.Source,
                        TenantId = tenantId,
                        ScopeName = package.MatchingSearchPattern.ConfigurationName
                    };
                    string previous = isUpdate ? entry.IntuneUpdateWin32AppId : entry.IntuneWin32AppId;
                    if (!string.IsNullOrEmpty(previous) && previous != appId)
                    {
                        (isUpdate ? entry.IntuneUpdateWin32AppIdHistory : entry.IntuneWin32AppIdHistory).Add(previous);
                    }

                    if (isUpdate)
                    {
                        entry.IntuneUpdateWin32AppId = appId;
                    }
                    else
                    {
                        entry.IntuneWin32AppId = appId;
                    }

                    entry.LastUpdatedUtc = DateTime.UtcNow;
                    return entry;
                });
            }
            catch (Exception ex)
            {
                logger?.LogWarning($"The Intune app {appId} of {package.Sdp.Title} was not recorded for its configuration: {ex.Message}");
                return false;
            }
        }
    }
}
