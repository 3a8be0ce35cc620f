using Microsoft.Extensions.Hosting;
using Newtonsoft.Json;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Base for a recurring job. ExecuteAsync subscribes to early events once, waits for the
    /// pre-condition, subscribes to events, then repeats the work with a delay of a configurable
    /// number of minutes between runs. Any exception in a pass leads to an exponential backoff
    /// before the next attempt.
    /// </summary>
    public abstract class BaseBackgroundService : BackgroundService
    {
        // Base delay for the post-failure backoff. The actual delay doubles per consecutive
        // failure (with a small jitter) up to <see cref="_failureMaxBackoff"/> so that a
        // background task that fails repeatedly does not flood the log output.
        private static readonly TimeSpan _failureBaseBackoff = TimeSpan.FromSeconds(5);
        private static readonly TimeSpan _failureMaxBackoff = TimeSpan.FromMinutes(5);

        protected readonly ICoreSettingsService _coreSettingsService;
        protected readonly IRegistry _registry;
        protected readonly IEventAggregator _eventAggregator;
        protected readonly VelverenLogger _baseBackgroundServiceLogger;
		protected readonly CompositeDisposable _disposables = new CompositeDisposable();

		private readonly string _implementingClass;
		private const int _defaultInterval = 60;
        private int backgroundServiceInterval = _defaultInterval;

        /// <summary>
        /// When null, GetInterval falls back to GetDefaultInterval, which returns 60 minutes.
        /// </summary>
        private readonly Func<int>? _intervalGenerator;

        // Consecutive loop iterations that ended in an exception. Reset to 0 on any clean
        // iteration. Used to scale the failure backoff (5s, 10s, 20s, 40s, ...).
        private int _consecutiveFailures;
        private readonly Random _backoffJitter = new Random();

        // Tracks whether SubscribeToEarlyEvents has run successfully for this instance.
        // If the call fails, this flag stays false and the next loop iteration retries.
        private bool _earlyEventsSubscribed;

		protected BaseBackgroundService(
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory,
            Func<int>? intervalGenerator = null)
        {
            _registry = registry;
            _eventAggregator = eventAggregator;
            _coreSettingsService = coreSettingsService;
            _implementingClass = GetType().Name;
            _baseBackgroundServiceLogger = loggerFactory.CreateInstance(_implementingClass);
            _intervalGenerator = intervalGenerator;
		}

        /// <summary>
        /// Called before the first subscription and again before every work pass. Returning false
        /// ends the current work cycle.
        /// </summary>
        protected abstract Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken);

        /// <summary>
        /// Exceptions from this method end the current pass and trigger the failure backoff.
        /// </summary>
        protected abstract Task PerformBackgroundTask(CancellationToken cancellationToken);

		public override async Task StopAsync(CancellationToken cancellationToken)
		{
			// The subscriptions held in _disposables are disposed before the base class cancels
			// and awaits ExecuteAsync.
			_disposables.Dispose();
			await base.StopAsync(cancellationToken);
		}

		/// <summary>
		/// Calls to this method are removed by the compiler in builds without DEBUG defined.
		/// </summary>
		[Conditional("DEBUG")]
        public void StartDebugSleep()
        {
            _baseBackgroundServiceLogger.LogDebug($"Starting {_implementingClass} in debug mode. Sleeping for 15 seconds to allow for debugging to attach.");
        }

        protected override async Task ExecuteAsync(CancellationToken cancellationToken)
        {
            // The registration only logs. Stopping the loop relies on the token being passed into
            // each await.
            cancellationToken.Register(() =>
            {
                _baseBackgroundServiceLogger.LogDebug($"Cancellation requested for {_implementingClass}");
            });
            _baseBackgroundServiceLogger.LogDebug($"{_implementingClass} is starting.");

            //Main loop. Keep looping until the service is stopped.
            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    // Retried at the top of every loop iteration until it succeeds, so a subclass that
                    // overrides SubscribeToEarlyEvents must be prepared to have it called more than once.
                    EnsureEarlyEventsSubscribed(cancellationToken);

                    // Together with the check in the inner loop, this means CheckPreConditionAsync
                    // runs twice before the first work pass. Implementations should tolerate
                    // repeated calls.
                    bool preCheckPassed = await CheckPreConditionAsync(cancellationToken).ConfigureAwait(false);

                    if (preCheckPassed)
                    {
                        _baseBackgroundServiceLogger.LogInformation($"Pre-condition check passed for {_implementingClass}");
                        _baseBackgroundServiceLogger.LogInformation($"Subscribing to events for {_implementingClass}");
                        SubscribeToEvents(cancellationToken);

                        // The pre-condition is checked again before every work pass. When it
                        // fails, control goes back to the outer loop, which runs SubscribeToEvents
                        // again once the check next passes. Overrides of SubscribeToEvents must
                        // therefore tolerate being called more than once.
                        while (!cancellationToken.IsCancellationRequested && await CheckPreConditionAsync(cancellationToken).ConfigureAwait(false))
                        {
                            _baseBackgroundServiceLogger.LogInformation($"Pre-condition check passed for {_implementingClass}");
                            _baseBackgroundServiceLogger.LogInformation($"Doing work for {_implementingClass}");
                            await PerformBackgroundTask(cancellationToken);
                            _baseBackgroundServiceLogger.LogInformation($"Work completed for {_implementingClass}");
                            backgroundServiceInterval = GetInterval();
                            _baseBackgroundServiceLogger.LogDebug($"Waiting for {backgroundServiceInterval} minute(s) before next check for {_implementingClass}");
                            await DelayAsync(TimeSpan.FromMinutes(backgroundServiceInterval), cancellationToken);
                        }
                    }
                    else
                    {
                        _baseBackgroundServiceLogger.LogInformation($"Pre-condition check not met for {_implementingClass}. Retrying in {backgroundServiceInterval} minute(s).");
                        // This wait uses the last stored interval, which is not re-read from the
                        // registry here. Until GetInterval has run once, it is 60 minutes.
                        await DelayAsync(TimeSpan.FromMinutes(backgroundServiceInterval), cancellationToken);
                    }

                    // Reaching here means the loop iteration completed cleanly (no exception),
                    // so any accumulated failure streak is over.
                    _consecutiveFailures = 0;
                }
                catch (OperationCanceledException e)
                {
                    // After this catch, the while condition sees the cancelled token and the loop
                    // exits without a backoff.
                    _baseBackgroundServiceLogger.LogInformation($"{_implementingClass} was canceled gracefully: {e.Message}");
                }
                catch (Exception e)
                {
                    // Apply an exponential backoff hold after a failure so the loop can recover
                    // from transient issues without flooding the log when the issue persists.
                    // The hold is cancellation-aware so StopAsync() still returns promptly.
                    _consecutiveFailures = Interlocked.Add(ref _consecutiveFailures, 1);
                    // Interlocked.Add returns the incremented value, so the first failure yields 1
                    // and maps to the 5 s base backoff.
                    var backoff = GetFailureBackoff(_consecutiveFailures);

                    _baseBackgroundServiceLogger.LogException(
                        $"in {nameof(ExecuteAsync)} for {_implementingClass}; backing off {backoff.TotalSeconds:F0}s before retry (failure #{_consecutiveFailures}):",
                        e,
                        string.Empty);

                    try
                    {
                        // If cancellation ends this hold, the exception is swallowed and the while
                        // condition ends the loop.
                        await Task.Delay(backoff, cancellationToken).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException)
                    {
                        // shutdown requested - outer while loop will exit
                    }
                }
            }

            _baseBackgroundServiceLogger.LogInformation($"{_implementingClass} is stopping");
        }

        // The wait between checks; a subclass may end it early.
        protected virtual Task DelayAsync(TimeSpan delay, CancellationToken cancellationToken)
        {
            return Task.Delay(delay, cancellationToken);
        }

        protected virtual int GetInterval()
        {
            var interval = _intervalGenerator ?? GetDefaultInterval;
            // The registry key is the class name plus "Interval", so a class named FooTask reads
            // "FooTaskInterval". The fallback is the generator's value, or 60. A non-numeric
            // stored value makes Int32.Parse throw, and the outer catch in ExecuteAsync then backs
            // off.
            backgroundServiceInterval = Int32.Parse(
                _registry.GetRegistryValueOrDefault($"{_implementingClass}Interval", interval().ToString()));
            UpdateInterval(backgroundServiceInterval);
            return backgroundServiceInterval;
        }

        private int GetDefaultInterval()
        {
            return _defaultInterval;
        }

        public void UpdateInterval(int interval)
        {
            _baseBackgroundServiceLogger.LogInformation($"Checking if interval for {_implementingClass} needs updated");
            //Key value will be the class name + "Interval". i.e. 60
            //The interval will be every 60 minutes for this particular task
            //verify that the interval is valid beyond negative numbers
            if (backgroundServiceInterval != interval && interval > 1)
            {
                _baseBackgroundServiceLogger.LogDebug($"Interval has changed. Updating interval to every {interval} minute(s).");
                backgroundServiceInterval = interval;
            }
            else
            {
                _baseBackgroundServiceLogger.LogInformation($"Interval for {_implementingClass} is already set to {interval} minute(s).");
            }
        }

        //This method retrieves an event argument
        //of type T and publishes it to the event aggregator
        //so subscribers to the event can handle the T event
        protected void HandleEvent<T>(T eventToHandle)
        {
            // The ! only silences the nullable warning, so a null event still throws here. Callers
            // must pass a non-null event.
            _baseBackgroundServiceLogger.LogDebug($"Received {eventToHandle!.GetType().Name} event");
            // Serializes the whole event for the debug log. This cost is paid on every event,
            // whatever the log level.
            _baseBackgroundServiceLogger.LogDebug($"Event: {JsonConvert.SerializeObject(eventToHandle)}");
            // Subscribers receive the event only after both log lines have been written.
            _eventAggregator.Publish(eventToHandle);
        }

        protected virtual void SubscribeToEvents(CancellationToken cancellationToken)
        {
        }

        /// <summary>
        /// Subscribes to "early" events that must be observable before this task's pre-condition check passes.
        /// Called from the top of every ExecuteAsync loop iteration until it succeeds.
        /// </summary>
        protected virtual void SubscribeToEarlyEvents(CancellationToken cancellationToken)
        {
        }

        // Wraps SubscribeToEarlyEvents so it runs until it has succeeded once for this instance.
        // A no-op override counts as success, so the loop does not retry forever for tasks
        // that simply have nothing to subscribe to.
        private void EnsureEarlyEventsSubscribed(CancellationToken cancellationToken)
        {
            if (_earlyEventsSubscribed)
            {
                return;
            }

            try
            {
                SubscribeToEarlyEvents(cancellationToken);
                // The flag is set only when no exception was thrown, so a no-op override counts as
                // success.
                _earlyEventsSubscribed = true;
            }
            catch (Exception e)
            {
                // Log but don't set the flag, so the next iteration retries.
                _baseBackgroundServiceLogger.LogException(
                    $"while subscribing to early events for {_implementingClass}; will retry on next loop iteration",
                    e,
                    string.Empty);
            }
        }

        // Exponential backoff with a small jitter.
        // consecutiveFailures == 1 -> ~5s
        // consecutiveFailures == 2 -> ~10s
        // consecutiveFailures == 3 -> ~20s
        // ... capped at _failureMaxBackoff (5 minutes)
        private TimeSpan GetFailureBackoff(int consecutiveFailures)
        {
            // 2^min(consecutiveFailures - 1, 16) guards against overflow if a service keeps
            // failing for a long time.
            var exponent = Math.Min(consecutiveFailures - 1, 16);
            // Worked values: failure 1 gives 5 s, failure 4 gives 5 × 2^3 = 40 s, and failure 7
            // gives 320 s, which is capped to 300 s. The exponent cap of 16 keeps Math.Pow bounded
            // before the 300 s cap applies.
            var rawSeconds = _failureBaseBackoff.TotalSeconds * Math.Pow(2, exponent);
            var cappedSeconds = Math.Min(rawSeconds, _failureMaxBackoff.TotalSeconds);
            // Adds 0 to 5 s of jitter, so the longest hold is just under 305 s.
            var jitter = _backoffJitter.NextDouble() * _failureBaseBackoff.TotalSeconds; // up to 1 base quantum
            return TimeSpan.FromSeconds(cappedSeconds + jitter);
        }
	}
}
