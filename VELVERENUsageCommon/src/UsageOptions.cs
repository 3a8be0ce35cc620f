using System;
using System.Collections.Generic;

namespace velveren.usage.common
{
    /// <summary>
    /// The mutable settings an application fills in for its usage stream; <see cref="Validate"/> turns them into the
    /// <see cref="ValidatedUsageOptions"/> a <see cref="UsageClient"/> sends with.
    /// </summary>
    public sealed class UsageOptions
    {
        /// <summary>The product id (pid) allocated for the telemetry stream.</summary>
        public int ProductId { get; set; }

        /// <summary>The per-stream key sent as <c>X-VELVEREN-Telemetry-Key</c>.</summary>
        public string TelemetryKey { get; set; } = string.Empty;

        public string CallerId { get; set; } = string.Empty;

        /// <summary>Semantic version of the sending application; blank falls back to the entry assembly's version.</summary>
        public string Version { get; set; } = string.Empty;

        /// <summary>Absolute URL the reports are posted to.</summary>
        public Uri? Endpoint { get; set; }

        /// <summary>Sent as <c>X-Api-Key</c> when set.</summary>
        public string? EdgeApiKey { get; set; }

        /// <summary>Allows plain HTTP to a public host.</summary>
        public bool AllowInsecureTransport { get; set; }

        public TimeSpan Timeout { get; set; } = TimeSpan.FromSeconds( 5 );

        public int MaxRequestBytes { get; set; } = 4096;

        public int MaxPayloadDepth { get; set; } = 10;

        /// <summary>How long the client sends nothing once it counts as offline; zero never goes offline.</summary>
        public TimeSpan OfflineCooldown { get; set; } = TimeSpan.FromMinutes( 1 );

        /// <summary>Transport failures in a row after which the client counts as offline.</summary>
        public int OfflineFailureThreshold { get; set; } = 3;

        /// <summary>Reads the backend-assigned record id from each success response.</summary>
        public bool CaptureRecordId { get; set; }

        public string? UserAgent { get; set; }

        /// <summary>Extra headers sent with every report.</summary>
        public IDictionary<string, string> DefaultHeaders { get; set; } = new Dictionary<string, string>( StringComparer.OrdinalIgnoreCase );

        /// <summary>Checks every setting; throws <see cref="UsageConfigurationException"/> at the first bad one.</summary>
        public ValidatedUsageOptions Validate() => ValidatedUsageOptions.Create( this );
    }
}
