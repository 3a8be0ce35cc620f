/*
 * Declares Intune reporting queries. They connect to a tenant, clear a cache, and fetch install
 * status, raw inventory, detected and supported apps, device instances and app lists. Many of them
 * take a useCache switch, and the tenant is given either by id or by name.
 */
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using TordeNia.ApplicationDiscovery;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IIntuneReportRepository
    {
        void ClearCache();
        Task<IEnumerable<string>> Connect(Guid tenantId);
        Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(bool useCache, string tenantName = "");
        Task<List<DetectedApp>> GetAppInventoryRawData(bool useCache, string tenantName = "");
        /// <summary>
        /// When omitted, productType defaults to ProductType.Unknown here and in both other methods
        /// that take it.
        /// </summary>
        Task<List<ManagedApp>> GetDetectedApps(bool useCache, Guid tenantId, ProductType productType = ProductType.Unknown);
        Task<List<ManagedApp>> GetAllSupportedAppsWithDetectionStatus(Guid tenantId, ProductType productType = ProductType.Unknown);
        Task<List<AppInstallationStatusItem>> GetCachedAppInstallStatus(bool useCache, Guid tenantId);
        Task<List<Win32LoBApp>> GetCachedApplicationListAsync(bool useCache, Guid tenantId);
        Task<List<DeviceAppInstance>> GetDeviceInstancesAsync(Guid tenantId, string applicationName, ProductType productType = ProductType.Unknown);
        /// <summary>
        /// Unlike GetCachedApplicationListAsync, this takes a raw filter string and neither a
        /// tenant id nor a cache switch.
        /// </summary>
        Task<List<Win32LoBApp>> GetApplicationListAsync(string requestFilter);
    }
}
