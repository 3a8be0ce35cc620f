/*
 * Records UI-open correlation IDs and, per feature key, the correlation IDs that used that
 * feature, each stamped with its UTC recording time. Every dictionary is trimmed to its 200 most
 * recently stamped IDs by EvictOldestIfOverCap right after each insert. ApplyTo copies the IDs
 * under the lock and writes each one into the payload's string properties. Nothing is removed when
 * reporting, so retained IDs reappear on every later ApplyTo.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia.Telemetry;

namespace AlroRex.Services
{
    /// <summary>
    /// Tracks, locally in memory, which UI sessions were opened and which features they used, so usage telemetry can
    /// report:
    /// - each <c>correlationId</c> passed to <see cref="IUiUsageTelemetryService.RecordUiOpened"/>;
    /// - each feature key's most recent <c>correlationId</c>s passed to
    ///   <see cref="IUiUsageTelemetryService.RecordFeatureUsed"/>.
    /// </summary>
    /// <remarks>
    /// Sessions are held entirely in memory, so a recording only reaches telemetry while the instance stays running long
    /// enough for a usage cycle to run. Recordings are capped per key (most recent kept).
    /// </remarks>
    public sealed class UiUsageTelemetryService : IUiUsageTelemetryService
    {
        internal const string OpenedKeyPrefix = "UiOpened.";
        internal const string FeatureUsedKeyPrefix = "UiFeatureUsed.";
        /// <summary>
        /// Applies separately to the opened set and to each feature key's set.
        /// </summary>
        internal const int MaxTrackedSessionsPerKey = 200;

        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly object _lock = new object();
        private readonly Dictionary<string, DateTime> _openedSessions = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Feature key to correlation ID to last recording time; both levels are case-insensitive.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, DateTime>> _featureSessions = new Dictionary<string, Dictionary<string, DateTime>>(StringComparer.OrdinalIgnoreCase);

        public UiUsageTelemetryService(ILoggerFactory loggerFactory)
        {
            _logger = loggerFactory?.CreateInstance(nameof(UiUsageTelemetryService));
        }

        public void RecordUiOpened(string correlationId)
        {
            if (string.IsNullOrWhiteSpace(correlationId))
                return;

            lock (_lock)
            {
                // Recording an ID already present refreshes its timestamp instead of adding a
                // duplicate, which moves it to the back of the eviction order.
                _openedSessions[correlationId] = DateTime.UtcNow;
                EvictOldestIfOverCap(_openedSessions);
            }

            _logger?.LogDebug("UI opened recorded.");
        }

        public void RecordFeatureUsed(string featureKey, string correlationId)
        {
            if (string.IsNullOrWhiteSpace(featureKey) || string.IsNullOrWhiteSpace(correlationId))
                return;

            lock (_lock)
            {
                if (!_featureSessions.TryGetValue(featureKey, out var sessions))
                {
                    sessions = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);
                    _featureSessions[featureKey] = sessions;
                }

                sessions[correlationId] = DateTime.UtcNow;
                EvictOldestIfOverCap(sessions);
            }
        }

        public void ApplyTo(PublisherUsage payload)
        {
            if (payload == null) throw new ArgumentNullException(nameof(payload));

            List<string> opened;
            Dictionary<string, List<string>> featureUsed;
            lock (_lock)
            {
                // Returns before touching the payload, so a null AdditionalProperties stays null
                // when nothing has been recorded.
                if (_openedSessions.Count == 0 && _featureSessions.Count == 0)
                    return;

                // Copies only the IDs; timestamps are not reported.
                opened = _openedSessions.Keys.ToList();
                featureUsed = _featureSessions.ToDictionary(kvp => kvp.Key, kvp => kvp.Value.Keys.ToList(), StringComparer.OrdinalIgnoreCase);
            }

            payload.AdditionalProperties ??= new Dictionary<string, string>();

            foreach (var correlationId in opened)
            {
                // The ID is both key suffix and value, e.g. "abc" gives "UiOpened.abc" = "abc".
                payload.AdditionalProperties[OpenedKeyPrefix + correlationId] = correlationId;
            }

            foreach (var kvp in featureUsed)
            {
                foreach (var correlationId in kvp.Value)
                {
                    // For feature "Export" and ID "abc" this writes "UiFeatureUsed.Export.abc" =
                    // "abc".
                    payload.AdditionalProperties[FeatureUsedKeyPrefix + kvp.Key + "." + correlationId] = correlationId;
                }
            }

            _logger?.LogDebug($"Applied UI usage state to telemetry payload (openedSessions: {opened.Count}, trackedFeatureKeys: {featureUsed.Count}).");
        }

        /// <summary>
        /// Removes the oldest-stamped entries until the dictionary is back at
        /// MaxTrackedSessionsPerKey; callers hold _lock.
        /// </summary>
        private static void EvictOldestIfOverCap(Dictionary<string, DateTime> sessions)
        {
            // Since it runs after every insert, excess is normally 1: at 201 entries, the single
            // oldest is removed.
            var excess = sessions.Count - MaxTrackedSessionsPerKey;
            if (excess <= 0)
                return;

            var evict = sessions.OrderBy(kvp => kvp.Value)
                .Select(kvp => kvp.Key)
                .Take(excess)
                .ToList();

            foreach (var correlationId in evict)
            {
                sessions.Remove(correlationId);
            }
        }
    }
}
