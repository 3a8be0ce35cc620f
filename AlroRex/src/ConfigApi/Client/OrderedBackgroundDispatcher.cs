using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client;

/// <summary>
/// Runs queued work on the thread pool, one item at a time, in the order it was enqueued.
/// Exceptions thrown by a work item are passed to the optional error callback.
/// </summary>
internal sealed class OrderedBackgroundDispatcher
{
    private readonly Action<Exception> _onError;
    private readonly object _lock = new object();
    private Task _chain = Task.CompletedTask;

    public OrderedBackgroundDispatcher(Action<Exception> onError = null)
    {
        _onError = onError;
    }

    public void Enqueue(Action work)
    {
        if (work == null)
        {
            return;
        }

        lock (_lock)
        {
            // Each item is chained onto the previous task, so it starts only after all earlier
            // items finish; the lock keeps two concurrent enqueues from both extending the same
            // old task.
            _chain = _chain.ContinueWith(_ => RunGuarded(work), CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default);
        }
    }

    private void RunGuarded(Action work)
    {
        try
        {
            work();
        }
        catch (Exception ex)
        {
            // Swallowing here keeps a failed item from faulting the chain; without it, later
            // continuations would still run but Drain callers would see the fault.
            _onError?.Invoke(ex);
        }
    }

    /// <summary>
    /// Returns a task that completes when all work enqueued so far has run.
    /// </summary>
    public Task Drain()
    {
        lock (_lock)
        {
            // Returns the tail at this moment; work enqueued after the call is not awaited.
            return _chain;
        }
    }
}
