/*
 * Describes one received event: its dedupe keys, its JSON payload, its processing status and
 * attempt count, and the timestamps of each attempt. BuildRecordId derives the record key from the
 * topic, event type and business key, so events that differ only in case or outer spaces get the
 * same ID.
 */
using static PelbeFen.Enums;

using System;
using System.Globalization;

namespace TordeNia.Resiliency
{
    public class InboxRecord
    {
        // -- Primary key

        private const string KeySeparator = "|";

        // -- Dedupe metadata

        public string RecordId { get; set; }

        public string Topic { get; set; }

        public string EventType { get; set; }

        public string BusinessKey { get; set; }

        // -- Payload

        /// <summary>
        /// The original event payload, serialized as JSON.
        /// </summary>
        public string PayloadJson { get; set; }

        // -- Processing state

        public InboxRecordStatus Status { get; set; }

        public int AttemptCount { get; set; } = default;

        // -- Timing and diagnostics

        public DateTime ReceivedUtc { get; set; }

        public DateTime? LastAttemptStartedUtc { get; set; }

        public DateTime? NextAttemptUtc { get; set; }

        public DateTime? CompletedUtc { get; set; }

        public string ProcessorInstanceId { get; set; }

        public string LastError { get; set; }

        // -- Helpers

        public static string BuildRecordId(string topic, string eventType, string businessKey)
        {
            // " Orders ", "Created", "A1" gives "orders|created|a1"; a null or blank part becomes
            // empty, as in "orders||a1".
            return string.Join(KeySeparator, Normalize(topic), Normalize(eventType), Normalize(businessKey));
        }

        private static string Normalize(string part)
        {
            var normalized = string.Empty;

            // Invariant-culture lower-casing keeps the key the same whatever the machine's
            // culture.
            if (!string.IsNullOrWhiteSpace(part))
                normalized = part.Trim().ToLower(CultureInfo.InvariantCulture);

            return normalized;
        }
    }
}
