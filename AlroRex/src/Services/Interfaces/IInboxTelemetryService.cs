using TordeNia.Telemetry;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Hub-receive-health counters tracked by <see cref="InboxHostedService"/>
    /// and surfaced on the next download-telemetry heartbeat as
    /// <see cref="PublisherUsage.InboxAcceptedSinceRestart"/> et al.
    ///
    /// Counter semantics: in-memory only, reset to zero at service startup. Field
    /// names in <see cref="PublisherUsage"/> carry "SinceRestart" suffix to make
    /// the reset obvious to downstream consumers.
    /// </summary>
    public interface IInboxTelemetryService
    {
        /// <summary>
        /// Accept-side counters, one per receive outcome: accepted, duplicate, resurrected and
        /// rejected. All are counted per topic.
        /// </summary>
        void RecordAccepted(string topic);
        void RecordDuplicate(string topic);
        void RecordResurrected(string topic);
        void RecordRejected(string topic);

        /// <summary>
        /// Drain-side counters that mirror the processing outcomes: completed, retried and
        /// dead-lettered.
        /// </summary>
        void RecordCompleted(string topic);
        void RecordRetry(string topic);
        void RecordDeadLettered(string topic);
        /// <summary>
        /// Takes a count, so a single recovery sweep is recorded in one call rather than once per
        /// item.
        /// </summary>
        void RecordAbandonedRecovered(string topic, int count);

        /// <summary>
        /// Copies the current counter values onto <paramref name="payload"/>.
        /// </summary>
        void ApplyTo(PublisherUsage payload);
    }
}
