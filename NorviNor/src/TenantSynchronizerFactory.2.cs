using Quartz;
using Quartz.Spi;
using System.Collections.Generic;

namespace NorviNor;

/// <summary>
/// Each fired trigger takes the next prepared synchronizer from the queue, so each instance runs at
/// most once.
/// </summary>
public class TenantSynchronizerFactory : IJobFactory
{
	private readonly Queue<TenantSynchronizer> _tenantSynchronizers = new Queue<TenantSynchronizer>();
	/// <summary>
	/// Store the used Jobs
	/// </summary>
	private readonly List<IJob> _jobs = new List<IJob>();

	/// <summary>
	/// Constructor for a new Tenant Synchronizer Factory
	/// </summary>
	/// <param name="tenantSynchronizers">The fresh clones of the tenant synchronizers</param>
	public TenantSynchronizerFactory(List<TenantSynchronizer> tenantSynchronizers)
	{
        foreach (var tenantSynchronizer in tenantSynchronizers)
        {
            _tenantSynchronizers.Enqueue(tenantSynchronizer);
        }
	}

	public IJob NewJob(TriggerFiredBundle bundle, IScheduler scheduler)
	{
        // Queue.Dequeue throws InvalidOperationException once more triggers fire than
        // synchronizers were supplied.
        return _tenantSynchronizers.Dequeue();
	} 

	public void ReturnJob(IJob job)
	{
		// Returned jobs are only collected here and never go back into the queue.
		_jobs.Add(job);
	}
}
