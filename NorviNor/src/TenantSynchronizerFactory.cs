/*
 * Acts as a Quartz job factory that hands out tenant synchronizers built in advance, in the order
 * they were given to the constructor. Jobs returned to the factory are kept in a list and are not
 * queued again.
 */
using System.Collections.Generic;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using Quartz;
using Quartz.Spi;

namespace NorviNor
{
    public class TenantSynchronizerFactory : IJobFactory
    {

        private readonly Queue<TenantSynchronizer> _tenantSynchronizers = new Queue<TenantSynchronizer>();
        private readonly List<IJob> _jobs = new List<IJob>();

        public TenantSynchronizerFactory(List<TenantSynchronizer> tenantSynchronizers)
        {
            foreach (var tenantSynchronizer in tenantSynchronizers)
            {
                _tenantSynchronizers.Enqueue(tenantSynchronizer);
            }
        }

        public IJob NewJob(TriggerFiredBundle bundle, IScheduler scheduler)
        {
            // Each call uses up one synchronizer. Once the queue is empty, Dequeue throws
            // InvalidOperationException.
            return this._tenantSynchronizers.Dequeue();
        }

        public void ReturnJob(IJob job)
        {
            _jobs.Add(job);
        }
    }
}
