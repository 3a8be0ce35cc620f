/*
 * Declares disposable database queries for device collections, optionally filtered by collection
 * id, for discovered instances of given managed apps, and for a search over given managed apps.
 */
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IConfigMgrDbRepository : IDisposable
    {
        Task<List<ConfigMgrCollection>> GetDeviceCollections(string collectionId = "");

        Task<IEnumerable<DeviceAppInstance>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch);

        Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch);
    }
}
