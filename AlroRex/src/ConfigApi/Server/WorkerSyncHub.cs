using System;
using Microsoft.AspNet.SignalR;
using AlroRex.ConfigApi.Client.Interfaces;

namespace AlroRex.ConfigApi.Server
{
    [VelverenSignalRAuthorize]
    public class WorkerSyncHub : Hub<IWorkerSyncHubClient>
    {
        // Uniquely identifies one CoreSettingsService process lifetime. Changes on every restart.
        private static readonly string ProcessInstanceId = Guid.NewGuid().ToString();

        /// <summary>
        /// Same value for every caller until the process restarts. A different value tells a client
        /// it is talking to a new service instance.
        /// </summary>
        public string GetServiceInstanceId()
        {
            return ProcessInstanceId;
        }
    }
}
