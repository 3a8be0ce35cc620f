using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Options;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Resiliency.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Resiliency;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Resiliency
{
	/// <summary>
	/// Tunes the inbox processor.
	/// </summary>
	public class InboxOptions
	{
		/// <summary>
		/// How long the processor sleeps when the inbox has nothing due to do. This is also
		/// the worst-case latency for a retry that is already due, so keep it short for events
		/// that the sender is waiting on.
		/// </summary>
		public TimeSpan PollInterval { get; set; } = TimeSpan.FromSeconds(15);

		/// <summary>
		/// Attempts a record is given before it is dead-lettered.
		/// </summary>
		public int MaxAttempts { get; set; } = 5;

		/// <summary>
		/// Delay before the first retry. Doubles from here up to <see cref="MaxRetryDelay"/>.
		/// Short enough that a genuine blip never delays anyone noticeably.
		/// </summary>
		public TimeSpan InitialRetryDelay { get; set; } = TimeSpan.FromMinutes(1);

		/// <summary>
		/// Longest gap between attempts.
		/// </summary>
		public TimeSpan MaxRetryDelay { get; set; } = TimeSpan.FromMinutes(30);

		/// <summary>
		/// How long an in-flight record may go unheard from before this service assumes the
		/// processor that owns it died mid-flight and takes it over.
		///
		/// Keep this comfortably longer than the longest expected attempt, or two processors
		/// will work the same record at once.
		/// </summary>
		public TimeSpan ProcessingLeaseTimeout { get; set; } = TimeSpan.FromHours(2);

		/// <summary>
		/// Records processed at the same time. Claims are requested in this many slots, so a
		/// processor never holds more work than it can start promptly.
		/// </summary>
		public int MaxConcurrency { get; set; } = 2;

		/// <summary>
		/// How long shutdown waits for in-flight records to finish. Past this the service
		/// stops anyway. A record interrupted here stays claimed and is picked up again when
		/// the service next starts.
		/// </summary>
		public TimeSpan ShutdownDrainTimeout { get; set; } = TimeSpan.FromSeconds(5);

		/// <summary>
		/// When true, any record still marked in-flight at startup is assumed to have been
		/// orphaned by the last shutdown and is released immediately rather than waiting out
		/// the lease.
		///
		/// Safe only because there is at most one processor per database file. If a second one
		/// ever ran against the same file this would reset its claims.
		/// </summary>
		public bool RecoverOrphanedRecordsOnStartup { get; set; } = true;

		/// <summary>
		/// How long completed records are kept before the per-day purge removes them.
		/// Completed rows serve no purpose beyond the redelivery guard, but a shorter window
		/// than the sender's retention could let the guard lapse.
		/// </summary>
		public TimeSpan CompletedRetention { get; set; } = TimeSpan.FromDays(14);

		/// <summary>
		/// How long the processor waits between writing a rate-limited health line per topic.
		/// </summary>
		public TimeSpan HealthLogInterval { get; set; } = TimeSpan.FromHours(1);

		/// <summary>
		/// How long an outstanding record may sit before the health line flags it at Warning.
		/// </summary>
		public TimeSpan StuckOutstandingThreshold { get; set; } = TimeSpan.FromHours(6);
	}

	/// <summary>
	/// Works the durable inbound queue for essential events.
	///
	/// An event is received, written to the inbox, acknowledged, and only then worked here.
	/// Processing is retried with backoff until it succeeds, fails permanently, or exhausts
	/// its attempt budget, at which point the record is dead-lettered.
	/// </summary>
	public sealed class InboxProcessorService : BackgroundService
	{
		private readonly IInboxRepository _inboxRepository;
		private readonly IInboxTelemetryService _telemetryService;
		private readonly VelverenLogger _logger;
		private readonly InboxOptions _options;
		/// <summary>
		/// Keys are "topic|eventType" compared case-insensitively, so consumers differing only in
		/// case collide and are rejected at construction.
		/// </summary>
		private readonly Dictionary<string, IInboxConsumer> _consumers;
		/// <summary>
		/// The set of topics this processor claims for; a topic with no consumer is never claimed,
		/// so its records are never worked here.
		/// </summary>
		private readonly HashSet<string> _topics;
		private readonly SemaphoreSlim _concurrencyLimiter;

		/// <summary>
		/// Identifies this service instance when it claims records.
		/// </summary>
		private readonly string _processorInstanceId = Guid.NewGuid().ToString("N");

		/// <summary>
		/// Completed rows are purged at most once per day. The purge is cheap, but running it
		/// on every poll is work with no benefit.
		/// </summary>
		private DateTime _nextPurgeDueUtc = DateTime.MinValue;

		/// <summary>
		/// Set on the first pass only, so the startup release of every in-flight record happens
		/// once per process and not on every poll.
		/// </summary>
		private bool _startupRecoveryDone;

		/// <summary>
		/// True when the last pass claimed and finished records, so the loop polls again at once
		/// instead of sleeping. Only an idle or failed pass waits out the poll interval.
		/// </summary>
		private bool _lastPassFoundWork;

		/// <summary>
		/// Next time the periodic per-topic health line is due. Starts due so the first log
		/// after startup shows whether anything is already outstanding.
		/// </summary>
		private DateTime _nextHealthLogDueUtc = DateTime.MinValue;

		/// <param name="inboxRepository">Queue this processor drains.</param>
		/// <param name="telemetryService">Per-topic counters.</param>
		/// <param name="consumers">All registered inbox consumers.</param>
		public InboxProcessorService(
			IInboxRepository inboxRepository,
			IInboxTelemetryService telemetryService,
			IEnumerable<IInboxConsumer> consumers,
			ILoggerFactory loggerFactory,
			IOptions<InboxOptions> options
		)
		{
			_inboxRepository = inboxRepository
				?? throw new ArgumentNullException(nameof(inboxRepository));
			_telemetryService = telemetryService
				?? throw new ArgumentNullException(nameof(telemetryService));
			_logger = loggerFactory?.CreateInstance(nameof(InboxProcessorService));
			_options = options?.Value ?? new InboxOptions();

			_consumers = new Dictionary<string, IInboxConsumer>(StringComparer.OrdinalIgnoreCase);
			_topics = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
			// A configured concurrency of zero or less still yields one slot, so the semaphore can
			// never block every record forever.
			_concurrencyLimiter = new SemaphoreSlim(Math.Max(1, _options.MaxConcurrency));

			// A null consumer list is treated as empty, which makes ExecuteAsync return at once.
			foreach (var consumer in consumers ?? Enumerable.Empty<IInboxConsumer>())
			{
				var key = BuildConsumerKey(consumer.Topic, consumer.EventType);
				// Registering two consumers for one topic and event type fails here at startup
				// rather than leaving the choice to dictionary order.
				if (_consumers.ContainsKey(key))
				{
					throw new InvalidOperationException(
						$"More than one inbox consumer is registered for topic '{consumer.Topic}' "
						+ $"and event type '{consumer.EventType}'. Each event type must have exactly one consumer."
					);
				}

				_consumers[key] = consumer;
				_topics.Add(consumer.Topic);
			}
		}

		/// <inheritdoc/>
		protected override async Task ExecuteAsync(CancellationToken stoppingToken)
		{
			// Registered consumers are what this service is responsible for. With none, there is
			// nothing it could ever process.
			if (_consumers.Count == 0)
			{
				_logger?.LogDebug("No inbox consumers are registered, so the inbox processor has nothing to do and will not start.");
				return;
			}

			_logger?.LogInformation(
				$"Inbox processor started for topic(s) [{string.Join(", ", _topics)}] with {_consumers.Count} consumer(s). "
					+ $"Polling every {_options.PollInterval.TotalSeconds:F0}s, up to {_options.MaxAttempts} attempts per record, {_options.MaxConcurrency} at a time."
			);

			// A fault in one pass must not stop the processor.
			while (!stoppingToken.IsCancellationRequested)
			{
				try
				{
					// A cancellation during shutdown ends the loop, while any other exception is
					// logged and the loop keeps polling.
					await RunOnceAsync(stoppingToken).ConfigureAwait(false);
				}
				catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested)
				{
					break;
				}
				catch (Exception ex)
				{
					_logger?.LogException(
						$"during an inbox processing pass. The processor will continue with the next poll",
						ex
					);
				}

				if (_lastPassFoundWork)
				{
					continue;
				}

				try
				{
					// The token makes shutdown interrupt the sleep instead of waiting out the full
					// poll interval.
					await Task.Delay(_options.PollInterval, stoppingToken).ConfigureAwait(false);
				}
				catch (OperationCanceledException)
				{
					break;
				}
			}

			_logger?.LogInformation("Inbox processor stopped.");
		}

		/// <summary>
		/// Runs a single processing pass. Exposed without the timing loop so a pass is
		/// deterministic under test.
		/// </summary>
		internal async Task RunOnceAsync(CancellationToken cancellationToken)
		{
			_lastPassFoundWork = false;

			// Recovery runs before claiming, so records released here can be claimed in the same
			// pass.
			RecoverAbandoned();

			// Request as many records as the concurrency allows, then process each one under
			// the concurrency limit.
			var claimed = _inboxRepository.ClaimDueRecords(
				_topics,
				_processorInstanceId,
				_options.MaxConcurrency
			);

			if (claimed.Count > 0)
			{
				// Select is lazy; Task.WhenAll enumerates it once, which starts every record's
				// task, and the semaphore then limits how many run at a time.
				var workItems = claimed.Select(record =>
					ProcessWithLimitAsync(record, cancellationToken)
				);
				var pass = Task.WhenAll(workItems);

				var drained = await DrainAsync(pass, claimed.Count, cancellationToken).ConfigureAwait(false);
				// Purge and health logging are skipped on an abandoned pass, so nothing extra runs
				// once shutdown has given up waiting.
				if (!drained)
				{
					// Shutdown arrived while records were still in flight and the grace period
					// ran out. Those records are still claimed and are recovered by
					// RecoverAbandoned() on the next start.
					return;
				}

				_lastPassFoundWork = true;
			}

			PurgeIfDue();
			LogHealthIfDue();
		}

		/// <summary>
		/// Waits for an in-flight pass, but no longer than the shutdown grace period past the
		/// moment cancellation arrives.
		///
		/// An interrupted record is redelivered rather than lost, so the only cost of not
		/// waiting is that it is processed again on the next start instead of during this one.
		/// </summary>
		/// <returns>
		/// True when the pass finished within the grace period, false when the caller should
		/// stop waiting.
		/// </returns>
		private async Task<bool> DrainAsync(Task running, int recordCount, CancellationToken cancellationToken)
		{
			// Race the pass against shutdown. The linked source is cancelled afterwards so the
			// waiting delay does not outlive the race.
			using (var raceCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken))
			{
				// An infinite delay tied to the linked token completes only when shutdown is
				// requested or the race source is cancelled.
				var shutdownSignal = Task.Delay(Timeout.Infinite, raceCts.Token);
				var winner = await Task.WhenAny(running, shutdownSignal).ConfigureAwait(false);
				// Cancelling here ends the infinite delay whichever task won, so it is not left
				// pending.
				raceCts.Cancel();

				if (winner == running)
				{
					// Normal operation: the pass finished before any shutdown.
					await running.ConfigureAwait(false);
					return true;
				}
			}

			// CancellationToken.None is used because the stopping token is already cancelled and
			// would end this grace delay at once.
			var timeout = Task.Delay(_options.ShutdownDrainTimeout, CancellationToken.None);
			var first = await Task.WhenAny(running, timeout).ConfigureAwait(false);

			if (first == running)
			{
				// Observed quietly so a fault during shutdown does not escape the pass.
				await ObserveQuietlyAsync(running).ConfigureAwait(false);
				return true;
			}

			_logger?.LogWarning(
				$"Shutdown was requested while {recordCount} inbox record(s) were still being processed, and they did not finish within "
					+ $"{_options.ShutdownDrainTimeout.TotalSeconds:F0}s. The processor is stopping without waiting for them so service shutdown is not delayed. "
					+ "They remain claimed and will be picked up again when the service next starts."
			);

			// Keep observing so a fault in an abandoned pass is not reported as an unobserved
			// task exception later.
			_ = ObserveQuietlyAsync(running);
			return false;
		}

		private static async Task ObserveQuietlyAsync(Task task)
		{
			// Every exception is swallowed, since a pass that finishes during shutdown has nobody
			// left to report its fault to.
			try { await task.ConfigureAwait(false); }
			catch { }
		}

		/// <summary>
		/// Releases records whose processor disappeared without reporting back.
		///
		/// On first call of a run, when
		/// <see cref="InboxOptions.RecoverOrphanedRecordsOnStartup"/> is set, every in-flight
		/// record is released regardless of age. That is what a service restart or upgrade leaves
		/// behind, so the work resumes the moment the new version is running rather than waiting
		/// out the lease.
		///
		/// All later calls use the lease timeout instead, because by then anything in flight
		/// belongs to this same run.
		/// </summary>
		private void RecoverAbandoned()
		{
			// With the default two-hour lease, a record claimed before now minus two hours counts
			// as abandoned.
			var leaseBefore = DateTime.UtcNow - _options.ProcessingLeaseTimeout;

			if (_startupRecoveryDone == false)
			{
				_startupRecoveryDone = true;

				if (_options.RecoverOrphanedRecordsOnStartup)
				{
					// Anything still marked in-flight from a previous process is by definition
					// unfinished, because this process has only just started.
					leaseBefore = DateTime.UtcNow;
				}
			}

			var recovered = _inboxRepository.RecoverAbandonedRecords(leaseBefore);

			if (recovered > 0)
			{
				// The repository returns one total without a per-topic breakdown, so every topic
				// is credited with the full count.
				foreach (var topic in _topics)
				{
					_telemetryService.RecordAbandonedRecovered(topic, recovered);
				}
			}
		}

		private async Task ProcessWithLimitAsync(InboxRecord record, CancellationToken cancellationToken)
		{
			try
			{
				// Cancellation while waiting means the slot was never taken, so returning before
				// the try block keeps Release from running unmatched.
				await _concurrencyLimiter.WaitAsync(cancellationToken).ConfigureAwait(false);
			}
			catch (OperationCanceledException)
			{
				// Shutting down before a slot was free. The record stays claimed and is
				// recovered on the next start.
				return;
			}

			try
			{
				await ProcessRecordAsync(record, cancellationToken).ConfigureAwait(false);
			}
			finally
			{
				// Release always runs, including when the attempt throws, so a faulting record
				// never costs a slot for good.
				_concurrencyLimiter.Release();
			}
		}

		private async Task ProcessRecordAsync(InboxRecord record, CancellationToken cancellationToken)
		{
			// A record that has been claimed more times than the attempt budget allows is one
			// whose last attempt did not survive to report an outcome.
			//
			// Dead-lettering it ends the loop. Left alone, the lease would expire and the
			// next run would claim it again.
			if (record.AttemptCount > _options.MaxAttempts)
			{
				Fail(
					record,
					$"Gave up after {_options.MaxAttempts} attempt(s). The record was re-claimed without a recorded outcome, which indicates the attempt did not survive to report one."
				);
				return;
			}

			var key = BuildConsumerKey(record.Topic, record.EventType);
			if (_consumers.TryGetValue(key, out var consumer) == false)
			{
				// No consumer exists for this exact payload, so retrying cannot help.
				Fail(
					record,
					$"No consumer is registered for topic '{record.Topic}' and event type '{record.EventType}'."
				);
				return;
			}

			InboxProcessResult result;
			try
			{
				var processed = await consumer.ProcessAsync(record, cancellationToken).ConfigureAwait(false);
				// A null result from a consumer counts as a transient failure, so it uses up
				// attempts instead of throwing.
				result = processed ?? InboxProcessResult.Retry("The consumer returned no result.");
			}
			catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
			{
				// Shutting down. Not a failure: the lease lets the next start redeliver it.
				_logger?.LogDebug($"Inbox record '{record.RecordId}' was interrupted by shutdown and will be retried after its lease expires.");
				return;
			}
			catch (Exception ex)
			{
				// An exception is treated as a transient failure.
				result = InboxProcessResult.Retry($"{ex.GetType().Name}: {ex.Message}");
				_logger?.LogException(
					$"while processing inbox record '{record.RecordId}' (topic '{record.Topic}', event '{record.EventType}')",
					ex
				);
			}

			switch (result.Outcome)
			{
				case InboxProcessOutcome.Completed:
					_inboxRepository.MarkCompleted(record.RecordId);
					_telemetryService.RecordCompleted(record.Topic);
					_logger?.LogInformation(
						$"Completed inbox record '{record.RecordId}' (topic '{record.Topic}', event '{record.EventType}') on attempt {record.AttemptCount}."
					);
					break;

				case InboxProcessOutcome.PermanentFailure:
					Fail(record, result.Error);
					break;

				// Any outcome other than Completed or PermanentFailure, including unknown values,
				// is treated as retryable.
				default:
					Retry(record, result.Error);
					break;
			}
		}

		private void Retry(InboxRecord record, string error)
		{
			// Once the attempt count reaches MaxAttempts, a retryable failure is dead-lettered;
			// with the default of 5, the fifth failure ends the record.
			if (record.AttemptCount >= _options.MaxAttempts)
			{
				Fail(record,
					$"Gave up after {record.AttemptCount} attempts. Last error: {error}");
				return;
			}

			var delay = CalculateBackoff(record.AttemptCount);

			// The next attempt is scheduled from now, not from the time the record was claimed.
			_inboxRepository.MarkFailed(record.RecordId, error, DateTime.UtcNow + delay);
			_telemetryService.RecordRetry(record.Topic);

			_logger?.LogWarning(
				$"Attempt {record.AttemptCount} of {_options.MaxAttempts} failed for inbox record '{record.RecordId}' "
					+ $"(topic '{record.Topic}', event '{record.EventType}'): {error}. "
					+ $"Retrying in {delay.TotalMinutes:F1} minute(s)."
			);
		}

		private void Fail(InboxRecord record, string error)
		{
			_inboxRepository.MarkDeadLettered(record.RecordId, error);
			_telemetryService.RecordDeadLettered(record.Topic);

			_logger?.LogError(
				$"Inbox record '{record.RecordId}' (topic '{record.Topic}', event '{record.EventType}') has been dead-lettered after {record.AttemptCount} attempt(s) "
					+ $"and will not be retried automatically: {error}"
			);
		}

		/// <summary>
		/// Doubles from <see cref="InboxOptions.InitialRetryDelay"/> up to
		/// <see cref="InboxOptions.MaxRetryDelay"/>.
		///
		/// The power is computed with a bit shift on a capped exponent rather than with
		/// Math.Pow, so that large attempt counts saturate at the cap instead of overflowing.
		/// </summary>
		private TimeSpan CalculateBackoff(int attemptCount)
		{
			// The exponent is clamped to the range 0 to 16: attempt 1 gives 0 and attempt 0 or
			// lower also gives 0, so the first retry uses the initial delay unchanged.
			var exponent = Math.Max(0, Math.Min(attemptCount - 1, 16));

			// With the defaults of one minute and thirty minutes, attempts 1 to 5 give 1, 2, 4, 8
			// and 16 minutes, and attempt 6 would give 32 minutes, which is capped to 30.
			long multiplier = 1L << exponent;
			long ticks = _options.InitialRetryDelay.Ticks * multiplier;

			// A product of zero or below, from a zero or negative initial delay or from overflow,
			// falls back to the cap.
			if (ticks <= 0 || ticks > _options.MaxRetryDelay.Ticks)
			{
				return _options.MaxRetryDelay;
			}

			return TimeSpan.FromTicks(ticks);
		}

		private void PurgeIfDue()
		{
			var now = DateTime.UtcNow;
			if (now < _nextPurgeDueUtc)
			{
				return;
			}

			// The next due time is set before the purge runs, so a purge that throws is not
			// retried until a day later.
			_nextPurgeDueUtc = now.AddDays(1);

			// Records completed more than CompletedRetention ago (14 days by default) are removed;
			// records from within that window stay to guard against redelivery.
			var purged = _inboxRepository.PurgeCompleted(now - _options.CompletedRetention);

			if (purged > 0)
			{
				_logger?.LogDebug($"Purged {purged} completed inbox record(s) older than {_options.CompletedRetention.TotalDays:F0} day(s).");
			}
		}

		/// <summary>
		/// Writes one health line per topic, so the logs show whether the inbox is draining
		/// or accumulating.
		///
		/// <para>Topics with nothing outstanding and nothing dead-lettered are skipped.</para>
		/// </summary>
		internal void LogHealthIfDue()
		{
			var now = DateTime.UtcNow;
			if (now < _nextHealthLogDueUtc)
			{
				return;
			}

			// The due time is moved on before the read, so a failing repository is retried only
			// once per interval instead of on every poll.
			_nextHealthLogDueUtc = now.Add(_options.HealthLogInterval);

			IReadOnlyList<InboxTopicSnapshot> snapshots;
			try
			{
				snapshots = _inboxRepository.GetSnapshots();
			}
			catch (Exception ex)
			{
				// Best-effort: a failed health read must never affect processing.
				_logger?.LogException("while reading inbox health. Processing is unaffected", ex);
				return;
			}

			if (snapshots == null)
			{
				return;
			}

			// Null snapshots and snapshots for topics with no consumer here are skipped.
			foreach (var snapshot in snapshots.Where(snapshot => snapshot != null && _topics.Contains(snapshot.Topic)))
			{
				var outstanding = snapshot.PendingCount + snapshot.ProcessingCount;
				if (outstanding == 0 && snapshot.DeadLetteredCount == 0)
				{
					continue;
				}

				var age = snapshot.OldestOutstandingAge.HasValue
					? $"{snapshot.OldestOutstandingAge.Value.TotalHours:F1}h"
					: "n/a";

				var line =
					$"Inbox health for topic '{snapshot.Topic}': {snapshot.PendingCount} pending, "
					+ $"{snapshot.ProcessingCount} processing, {snapshot.DeadLetteredCount} dead-lettered. "
					+ $"Oldest outstanding record: {age}.";

				// Only outstanding age sets the stuck flag; dead-lettered records raise the
				// warning on their own.
				var stuck = snapshot.OldestOutstandingAge.HasValue
					&& snapshot.OldestOutstandingAge.Value > _options.StuckOutstandingThreshold;

				if (snapshot.DeadLetteredCount > 0 || stuck)
				{
					_logger?.LogWarning(
						$"{line} "
						+ (snapshot.DeadLetteredCount > 0
							? "Dead-lettered records gave up and will not be retried without a re-send from the sender. "
							: string.Empty)
						+ (stuck
							? $"Outstanding work is older than the {_options.StuckOutstandingThreshold.TotalHours:F0}h stuck threshold. "
							: string.Empty)
						+ "Collect logs to capture the inbox database for analysis."
					);
				}
				else
				{
					_logger?.LogInformation(line);
				}
			}
		}

		/// <summary>
		/// The separator lets a topic and event type that share a prefix still produce distinct
		/// keys, unless a part itself contains "|".
		/// </summary>
		private static string BuildConsumerKey(string topic, string eventType)
			=> $"{topic}|{eventType}";
	}

	/// <summary>
	/// Outcome of one processing attempt.
	/// </summary>
	public class InboxProcessResult
	{
		/// <summary>
		/// The constructor is private, so results are created only through the Success, Retry and
		/// Fail factories.
		/// </summary>
		private InboxProcessResult(InboxProcessOutcome outcome, string error)
		{
			Outcome = outcome;
			Error = error;
		}

		/// <summary>How the attempt ended.</summary>
		public InboxProcessOutcome Outcome { get; }

		/// <summary>Human-readable failure detail, recorded against the record for diagnostics.</summary>
		public string Error { get; }

		/// <summary>
		/// The work is complete.
		/// </summary>
		public static InboxProcessResult Success() => new InboxProcessResult(InboxProcessOutcome.Completed, null);

		/// <summary>
		/// A transient failure. The record is retried with backoff until its attempt budget is
		/// exhausted, at which point it is dead-lettered.
		/// </summary>
		public static InboxProcessResult Retry(string error)
			=> new InboxProcessResult(InboxProcessOutcome.RetryableFailure, error);

		/// <summary>
		/// Retrying cannot succeed, for example because the payload can no longer be
		/// deserialized. Dead-lettered immediately rather than burning the attempt budget.
		/// </summary>
		public static InboxProcessResult Fail(string error)
			=> new InboxProcessResult(InboxProcessOutcome.PermanentFailure, error);
	}
}
