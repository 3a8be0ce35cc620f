using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Reads collections and applications through the injected client; disposing this repository
    /// also disposes that client when it implements IDisposable, so a shared client must not be
    /// passed in.
    /// </summary>
    public class ConfigMgrApiDbRepository : IConfigMgrDbRepository, IDisposable
    {
        private readonly IConfigMgrClient _apiClient;

        private bool _disposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="ConfigMgrApiDbRepository"/> class.
        /// </summary>
        /// <param name="configMgrClient"></param>
        public ConfigMgrApiDbRepository(IConfigMgrClient configMgrClient)
        {
            _apiClient = configMgrClient;
        }

        /// <summary>
        /// Gets the device collections from ConfigMgr.
        /// </summary>
        /// <param name="collectionId">The collection identifier.</param>
        /// <returns></returns>
        public async Task<List<ConfigMgrCollection>> GetDeviceCollections(string collectionId = "")
        {
            // An empty collectionId is passed through unchanged to the client.
            return await _apiClient.GetDeviceCollectionsAsync(collectionId).ConfigureAwait(false);
        }

        /// <summary>
        /// Gets information about the detected state for each client for applications in the input
        /// </summary>
        /// <param name="appsToSearch"></param>
        /// <returns></returns>
        public async Task<IEnumerable<DeviceAppInstance>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch)
        {
            // ToList enumerates the input once, so a deferred query is evaluated here before the
            // call; a null input throws here.
            return await _apiClient.GetDiscoveredConfigMgrApplicationsAsync(appsToSearch.ToList()).ConfigureAwait(false);
        }

        /// <summary>
        /// Checks for Managed applications to be present in the integrated Deployment Types
        /// </summary>
        /// <param name="appsToSearch"></param>
        /// <returns> List of Applications present in SCCM</returns>
        public async Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch)
        {
            return await _apiClient.GetManagedConfigMgrApplicationsAsync(appsToSearch.ToList()).ConfigureAwait(false);
        }

        /// <summary>
        /// Repeated calls are harmless because the flag is set after the first pass; the client is
        /// only released on the explicit Dispose path.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    if (_apiClient is IDisposable disposable)
                        disposable.Dispose();
                }
                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // No finalizer is declared here, so this only stops finalization by a derived class.
            GC.SuppressFinalize(this);
        }
    }


}
