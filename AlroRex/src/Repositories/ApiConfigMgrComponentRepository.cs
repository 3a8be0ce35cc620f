/*
 * Adapts an asynchronous config-manager client to a synchronous repository interface: each method
 * forwards its argument to the matching client call, blocks the calling thread until that task
 * finishes, and returns the result unchanged.
 */
using static PelbeFen.Enums;
using System.Collections.Generic;
using TordeNia.ConfigMgr;
using AlroRex.ConfigApi.Client.Interfaces;

namespace AlroRex.Repositories
{
    public class ApiConfigMgrComponentRepository : Interfaces.IConfigMgrComponentRepository
    {
        private readonly IConfigMgrClient _apiClient;

        public ApiConfigMgrComponentRepository(IConfigMgrClient configMgrClient)
        {
            _apiClient = configMgrClient;
        }

        public List<SmsComponent> GetComponents()
        {
            // GetAwaiter().GetResult() blocks instead of awaiting, and it rethrows the task's own
            // exception rather than wrapping it in an AggregateException; every method here works
            // this way.
            return _apiClient.GetComponentsAsync().GetAwaiter().GetResult();
        }

        public SmsComponentState QueryComponent(SmsComponent smsComponent)
        {
            return _apiClient.QueryComponent(smsComponent).GetAwaiter().GetResult();
        }

        public int RestartComponent(SmsComponent smsComponent)
        {
            return _apiClient.RestartComponent(smsComponent).GetAwaiter().GetResult();
        }

        public int StartComponent(SmsComponent smsComponent)
        {
            return _apiClient.StartComponent(smsComponent).GetAwaiter().GetResult();
        }

        public int StopComponent(SmsComponent smsComponent)
        {
            return _apiClient.StopComponent(smsComponent).GetAwaiter().GetResult();
        }
    }
}
