/*
 * Defines plain data shapes for telemetry: a per-schedule summary, a per-run sync summary, and
 * per-target counters that sit inside the run summary through its Targets list. Each property
 * carries a JsonProperty attribute, so its JSON key comes from the attribute string and stays the
 * same if the C# property is renamed. The classes hold no logic or shared state: callers fill the
 * setters and Newtonsoft.Json serializes the result. String and collection properties start empty,
 * so an unset one serializes as an empty string, array or object rather than null.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace TordeNia.Telemetry
{
    /// <summary>
    /// Telemetry-safe schedule usage summary.
    /// Intentionally excludes schedule names, payloads, names, groups, notes, and PII.
    /// </summary>
    public class ScheduleUsage
    {
        [JsonProperty(PropertyName = "id")]
        public Guid Id { get; set; }

        [JsonProperty(PropertyName = "scheduleType")]
        public string ScheduleType { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "isLegacyDefault")]
        public bool IsLegacyDefault { get; set; }

        [JsonProperty(PropertyName = "enabled")]
        public bool Enabled { get; set; }

        /// <summary>
        /// Only null is ignored here, so a schedule without an interval has no hourlyInterval key
        /// at all, while a value of 0 is still written out.
        /// </summary>
        [JsonProperty(PropertyName = "hourlyInterval", NullValueHandling = NullValueHandling.Ignore)]
        public int? HourlyInterval { get; set; }

        /// <summary>
        /// Targets, Sources and Overlap are single strings in this class, unlike the list-shaped
        /// Targets in SyncHistoryUsage.
        /// </summary>
        [JsonProperty(PropertyName = "targets")]
        public string Targets { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "tenantCount")]
        public int TenantCount { get; set; }

        [JsonProperty(PropertyName = "sources")]
        public string Sources { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "fullScope")]
        public bool FullScope { get; set; }

        [JsonProperty(PropertyName = "priorityOnly")]
        public bool PriorityOnly { get; set; }

        [JsonProperty(PropertyName = "syncPriority")]
        public bool SyncPriority { get; set; }

        [JsonProperty(PropertyName = "overlap")]
        public string Overlap { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "runMissedOnStartup")]
        public bool RunMissedOnStartup { get; set; }

        [JsonProperty(PropertyName = "launchSupSync")]
        public bool LaunchSupSync { get; set; }

        /// <summary>
        /// NextRun and LastRun drop their keys when null; the date format comes from the serializer
        /// settings, since this attribute does not set one.
        /// </summary>
        [JsonProperty(PropertyName = "nextRun", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? NextRun { get; set; }

        [JsonProperty(PropertyName = "lastRun", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? LastRun { get; set; }
    }

    /// <summary>
    /// Telemetry-safe sync history summary.
    /// Intentionally excludes raw history rows, item names, publisher IDs, errors, private data, groups, and payloads.
    /// </summary>
    public class SyncHistoryUsage
    {
        [JsonProperty(PropertyName = "runId")]
        public Guid RunId { get; set; }

        [JsonProperty(PropertyName = "triggerType")]
        public string TriggerType { get; set; } = string.Empty;

        /// <summary>
        /// Starts as an empty list, so a run with no schedule IDs serializes as an empty array.
        /// </summary>
        [JsonProperty(PropertyName = "scheduleIds")]
        public List<Guid> ScheduleIds { get; set; } = new List<Guid>();

        [JsonProperty(PropertyName = "startUtc")]
        public DateTime StartUtc { get; set; }

        [JsonProperty(PropertyName = "endUtc")]
        public DateTime EndUtc { get; set; }

        /// <summary>
        /// Nothing here derives this from StartUtc and EndUtc, so the code that fills the object
        /// must keep them consistent: a start of 10:00:00 and an end of 10:01:30 give 90.
        /// </summary>
        [JsonProperty(PropertyName = "durationSeconds")]
        public int DurationSeconds { get; set; }

        [JsonProperty(PropertyName = "succeeded")]
        public bool Succeeded { get; set; }

        /// <summary>
        /// Succeeded and HasError are independent flags, and this class enforces no relation
        /// between them.
        /// </summary>
        [JsonProperty(PropertyName = "hasError")]
        public bool HasError { get; set; }

        [JsonProperty(PropertyName = "tenantCount")]
        public int TenantCount { get; set; }

        [JsonProperty(PropertyName = "platforms")]
        public List<string> Platforms { get; set; } = new List<string>();

        [JsonProperty(PropertyName = "sources")]
        public string Sources { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "priorityOnly")]
        public bool PriorityOnly { get; set; }

        [JsonProperty(PropertyName = "itemCount")]
        public int ItemCount { get; set; }

        /// <summary>
        /// SucceededCount and FailedCount are not checked against ItemCount, so keeping their
        /// totals consistent is up to the caller.
        /// </summary>
        [JsonProperty(PropertyName = "succeededCount")]
        public int SucceededCount { get; set; }

        [JsonProperty(PropertyName = "failedCount")]
        public int FailedCount { get; set; }

        /// <summary>
        /// Each entry serializes as a nested object with the keys declared in
        /// SyncHistoryTargetUsage.
        /// </summary>
        [JsonProperty(PropertyName = "targets")]
        public List<SyncHistoryTargetUsage> Targets { get; set; } = new List<SyncHistoryTargetUsage>();

        /// <summary>
        /// Serializes as a JSON object whose property names are the cause strings and whose values
        /// are counts. A cause can appear only once, so repeated causes must be summed into one
        /// entry.
        /// </summary>
        [JsonProperty(PropertyName = "failureCauses")]
        public Dictionary<string, int> FailureCauses { get; set; } = new Dictionary<string, int>();

        [JsonProperty(PropertyName = "warningCauses")]
        public Dictionary<string, int> WarningCauses { get; set; } = new Dictionary<string, int>();
    }

    /// <summary>
    /// Per-target sync counters for telemetry.
    /// </summary>
    public class SyncHistoryTargetUsage
    {
        /// <summary>
        /// The counters below are plain independent integers with no checks, so nothing forces, for
        /// example, Processed to stay at or below Candidate.
        /// </summary>
        [JsonProperty(PropertyName = "target")]
        public string Target { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "candidate")]
        public int Candidate { get; set; }

        [JsonProperty(PropertyName = "processed")]
        public int Processed { get; set; }

        [JsonProperty(PropertyName = "published")]
        public int Published { get; set; }

        [JsonProperty(PropertyName = "updated")]
        public int Updated { get; set; }

        [JsonProperty(PropertyName = "failed")]
        public int Failed { get; set; }

        [JsonProperty(PropertyName = "filtered")]
        public int Filtered { get; set; }

        [JsonProperty(PropertyName = "skipped")]
        public int Skipped { get; set; }
    }
}
