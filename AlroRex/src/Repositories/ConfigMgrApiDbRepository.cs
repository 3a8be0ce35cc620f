/*
 * Reads ConfigMgr device collections and application data through an injected client. Each
 * IEnumerable argument is turned into a List before the call. The client is disposed along with
 * the repository when it implements IDisposable.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using TordeNia;
using TordeNia.ConfigMgr;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Linq;
using System;

namespace AlroRex.Repositories
{
    public class ConfigMgrApiDbRepository : IConfigMgrDbRepository, IDisposable
    {
        private readonly IConfigMgrClient _apiClient;
        private bool _disposed;


        public ConfigMgrApiDbRepository(IConfigMgrClient configMgrClient)
        {
            _apiClient = configMgrClient;
        }

        public async Task<List<ConfigMgrCollection>> GetDeviceCollections(string collectionId = "")
        {
            return await _apiClient.GetDeviceCollectionsAsync(collectionId).ConfigureAwait(false);
        }

        /// <summary>
        /// ToList enumerates appsToSearch once here, so a lazy sequence is fully evaluated before
        /// the client call is made.
        /// </summary>
        public async Task<IEnumerable<TordeNia.ApplicationDiscovery.DeviceAppInstance>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch)
        {
            return await _apiClient.GetDiscoveredConfigMgrApplicationsAsync(appsToSearch.ToList()).ConfigureAwait(false);
        }

        public async Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch)
        {
            return await _apiClient.GetManagedConfigMgrApplicationsAsync(appsToSearch.ToList()).ConfigureAwait(false);
        }

        /// <summary>
        /// The _disposed flag makes repeated calls do nothing; the client is released only when
        /// disposing is true and only if it implements IDisposable.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    if (_apiClient is IDisposable disposableClient)
                    {
                        disposableClient.Dispose();
                    }
                }
                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(disposing: true);
            // SuppressFinalize follows the standard dispose pattern; the class declares no
            // finalizer of its own.
            GC.SuppressFinalize(this);
        }
    }
}
