using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Reads the ConfigMgr site database directly over SQL through <see cref="ConfigMgrDbHelper"/>,
    /// which connects with the current core settings when first used and is built again when they
    /// differ from the ones it was built from. The helper reads its SQL
    /// timeout and view choice from the service's registry key itself, so the registry provider
    /// the factory hands in is not needed here.
    /// </summary>
    public class ConfigMgrSqlDbRepository : IConfigMgrDbRepository
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private ConfigMgrDbHelper _dbHelper;
        private object _dbHelperBuiltFrom;
        private bool _disposed;

        public ConfigMgrSqlDbRepository(ICoreSettingsService coreSettingsService, IRegistry registry)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
        }

        private ConfigMgrDbHelper DbHelper
        {
            get
            {
                if (_disposed)
                    throw new ObjectDisposedException(nameof(ConfigMgrSqlDbRepository));
                var settings = _coreSettingsService.GetCoreSettings();
                var builtFrom = (settings.ScanSccmServerName, settings.ScanSccmDatabaseName, settings.ScanSccmConnectionMethod, settings.ScanSccmUsername, settings.ScanSccmPassword, settings.DeviceCollection);
                if (builtFrom.Equals(_dbHelperBuiltFrom))
                    return _dbHelper;
                _dbHelper?.Dispose();
                _dbHelperBuiltFrom = builtFrom;
                return _dbHelper = new ConfigMgrDbHelper(settings);
            }
        }

        public async Task<List<ConfigMgrCollection>> GetDeviceCollections(string collectionId = "")
        {
            var collections = await DbHelper.GetCollectionsAsync().ConfigureAwait(false);
            if (string.IsNullOrEmpty(collectionId))
                return collections;
            return collections.Where(c => string.Equals(c.CollectionID, collectionId, StringComparison.OrdinalIgnoreCase)).ToList();
        }

        public async Task<IEnumerable<DeviceAppInstance>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch)
        {
            var discovered = await DbHelper.GetDiscoveredApplicationsAsync(appsToSearch).ConfigureAwait(false);
            return discovered.Select(d => new DeviceAppInstance
            {
                ApplicationName = d.ApplicationName,
                ApplicationVersion = d.ApplicationVersion,
                DeviceName = d.DeviceName,
                DiscoveryCrumb = d.DiscoveryCrumb
            }).ToList();
        }

        public Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch)
            => DbHelper.SearchManagedApplicationsInConfigMgr(appsToSearch);

        public void Dispose()
        {
            if (_disposed)
                return;
            _dbHelper?.Dispose();
            _disposed = true;
        }
    }
}
