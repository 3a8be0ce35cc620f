/*
 * Keeps running per-topic inbox counters in memory and, on each ApplyTo call, writes them together
 * with gauge values from the inbox repository into the string properties of a usage payload. The
 * Record methods feed Increment, which updates a two-level topic/metric dictionary under a single
 * lock. ApplyTo copies that dictionary under the same lock, then reads repository snapshots and
 * writes every value without holding it. Counters are never cleared, so each ApplyTo reports
 * totals accumulated since the service was constructed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Telemetry;

namespace AlroRex.Services
{
    /// <summary>
    /// Tracks per-topic inbox counters locally and writes them onto usage payloads.
    /// </summary>
    public sealed class InboxTelemetryService : IInboxTelemetryService
    {
        /// <summary>
        /// Every written key is KeyPrefix + topic + "." + one of the metric names below, so topic
        /// "Orders" with AcceptedKey becomes "Inbox.Orders.Accepted".
        /// </summary>
        internal const string KeyPrefix = "Inbox.";
        internal const string AcceptedKey = "Accepted";
        internal const string DuplicateKey = "Duplicate";
        internal const string ResurrectedKey = "Resurrected";
        internal const string RejectedKey = "Rejected";
        internal const string CompletedKey = "Completed";
        internal const string RetriedKey = "Retried";
        internal const string DeadLetteredKey = "DeadLettered";
        internal const string AbandonedRecoveredKey = "AbandonedRecovered";
        internal const string PendingKey = "Pending";
        internal const string ProcessingKey = "Processing";
        internal const string DeadLetterDepthKey = "DeadLetterDepth";
        internal const string OldestOutstandingMinutesKey = "OldestOutstandingMinutes";

        /// <summary>
        /// Hard cap on distinct topics held in memory. Topics are a small fixed set of feature names, so this only guards
        /// against unbounded growth from a caller that passes arbitrary values.
        /// </summary>
        internal const int MaxTrackedTopics = 50;

        private readonly IInboxRepository _inboxRepository;
        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly object _lock = new object();
        /// <summary>
        /// Maps topic to metric to running total. Both levels compare case-insensitively, so
        /// "Orders" and "orders" share one set of counters. Only touched under _lock.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, long>> _counters =
            new Dictionary<string, Dictionary<string, long>>(StringComparer.OrdinalIgnoreCase);

        public InboxTelemetryService(IInboxRepository inboxRepository, ILoggerFactory loggerFactory)
        {
            // The repository is required, while the logger may be null because every log call
            // below goes through ?.
            _inboxRepository = inboxRepository ?? throw new ArgumentNullException(nameof(inboxRepository));
            _logger = loggerFactory?.CreateInstance(nameof(InboxTelemetryService));
        }

        public void RecordAccepted(string topic) => Increment(topic, AcceptedKey, 1);

        public void RecordDuplicate(string topic) => Increment(topic, DuplicateKey, 1);

        public void RecordResurrected(string topic) => Increment(topic, ResurrectedKey, 1);

        public void RecordRejected(string topic) => Increment(topic, RejectedKey, 1);

        public void RecordCompleted(string topic) => Increment(topic, CompletedKey, 1);

        public void RecordRetry(string topic) => Increment(topic, RetriedKey, 1);

        public void RecordDeadLettered(string topic) => Increment(topic, DeadLetteredKey, 1);

        /// <summary>
        /// A count of zero or less is dropped by Increment rather than recorded.
        /// </summary>
        public void RecordAbandonedRecovered(string topic, int count) => Increment(topic, AbandonedRecoveredKey, count);

        public void ApplyTo(PublisherUsage payload)
        {
            if (payload == null) throw new ArgumentNullException(nameof(payload));

            Dictionary<string, Dictionary<string, long>> counters;
            lock (_lock)
            {
                // Copies both dictionary levels under the lock so the writes below can run
                // unlocked while recorders keep changing the live inner dictionaries.
                counters = _counters.ToDictionary(kvp => kvp.Key, kvp => new Dictionary<string, long>(kvp.Value, StringComparer.OrdinalIgnoreCase), StringComparer.OrdinalIgnoreCase);
            }

            // Read after the lock is released, so a slow repository call does not block recorders.
            var snapshots = _inboxRepository.GetSnapshots();

            // With nothing counted and no outstanding work, the payload is left untouched,
            // including a null AdditionalProperties.
            if (counters.Count == 0 && snapshots.Count == 0)
                return;

            payload.AdditionalProperties ??= new Dictionary<string, string>();

            foreach (var kvp in counters)
            {
                foreach (var metric in kvp.Value)
                {
                    Write(payload, kvp.Key, metric.Key, metric.Value.ToString(CultureInfo.InvariantCulture));
                }
            }

            foreach (var snapshot in snapshots)
            {
                WriteGauges(payload, snapshot.Topic, snapshot.PendingCount, snapshot.ProcessingCount, snapshot.DeadLetteredCount, snapshot.OldestOutstandingAge);
            }

            // Topics that have counters but no snapshot get zero gauges, so every counted topic
            // reports all four gauges; matching is case-insensitive and a null snapshot topic
            // counts as empty.
            var reportedTopics = new HashSet<string>(snapshots.Select(x => x.Topic ?? string.Empty), StringComparer.OrdinalIgnoreCase);
            foreach (var topic in counters.Keys.Where(topic => !reportedTopics.Contains(topic)))
            {
                WriteGauges(payload, topic, 0, 0, 0, TimeSpan.Zero);
            }

            _logger?.LogDebug($"Applied inbox telemetry to the usage payload (topicsWithCounters: {counters.Count}, topicsWithOutstandingWork: {snapshots.Count}).");
        }

        private static void WriteGauges(PublisherUsage payload, string topic, int pending, int processing, int deadLettered, TimeSpan? oldestOutstandingAge)
        {
            Write(payload, topic, PendingKey, pending.ToString(CultureInfo.InvariantCulture));
            Write(payload, topic, ProcessingKey, processing.ToString(CultureInfo.InvariantCulture));
            Write(payload, topic, DeadLetterDepthKey, deadLettered.ToString(CultureInfo.InvariantCulture));
            // The cast truncates, so an age of 90 minutes 50 seconds is written as "90"; a null
            // age is written as "0".
            var oldestMinutes = oldestOutstandingAge.HasValue ? (long)oldestOutstandingAge.Value.TotalMinutes : 0L;
            Write(payload, topic, OldestOutstandingMinutesKey, oldestMinutes.ToString(CultureInfo.InvariantCulture));
        }

        private static void Write(PublisherUsage payload, string topic, string metric, string value)
        {
            // The indexer overwrites an existing key instead of throwing on a repeat.
            payload.AdditionalProperties[KeyPrefix + topic + "." + metric] = value;
        }

        private void Increment(string topic, string metric, long amount)
        {
            // Blank topics and non-positive amounts are ignored silently.
            if (string.IsNullOrWhiteSpace(topic) || amount <= 0) return;

            lock (_lock)
            {
                if (!_counters.TryGetValue(topic, out var topicCounters))
                {
                    // The cap only stops new topics; topics already tracked keep counting. With 50
                    // topics held, each record for a 51st topic is dropped and logs this warning
                    // again.
                    if (_counters.Count >= MaxTrackedTopics)
                    {
                        _logger?.LogWarning($"Refusing to track inbox telemetry for topic '{topic}' because {MaxTrackedTopics} topics are already tracked. Topics are expected to be a small fixed set of feature names.");
                        return;
                    }

                    topicCounters = new Dictionary<string, long>(StringComparer.OrdinalIgnoreCase);
                    _counters[topic] = topicCounters;
                }

                // A metric not yet present leaves current at 0, so the first record stores just
                // the amount.
                topicCounters.TryGetValue(metric, out var current);
                topicCounters[metric] = current + amount;
            }
        }
    }
}
