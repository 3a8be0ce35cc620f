using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>
    /// Describes one of the service's permissions and whether the reporting user holds it.
    /// </summary>
    public class PermissionInfo
    {
        /// <summary>
        /// Hardcoded permission identifier (e.g. "reload.settings"). Stable contract value.
        /// </summary>
        public string Role { get; set; }

        /// <summary>
        /// Localized display name (server culture).
        /// </summary>
        public string FriendlyName { get; set; }

        /// <summary>
        /// Localized description (server culture).
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Display name of the permission group (e.g. "User Management").
        /// </summary>
        public string GroupName { get; set; }

        /// <summary>
        /// True if the user holds the role directly (exact role membership).
        /// </summary>
        public bool DirectlyHeld { get; set; }

        /// <summary>
        /// Effective permission result.
        /// </summary>
        public bool Granted { get; set; }
        
        /// <summary>
        /// Effective permission result display string.
        /// </summary>
        public string GrantedDisplay { get { return Granted ? "Granted" : "Not granted"; } }
    }

    public class PermissionsResponse
    {
        /// <summary>
        /// The user the report was built for (DOMAIN\user or machine\user).
        /// </summary>
        public string UserName { get; set; }

        /// <summary>
        /// The service host machine name.
        /// </summary>
        public string ServerName { get; set; }

        public bool IsLocalAdmin { get; set; }
        public string AuthenticationType { get; set; }
        public List<PermissionInfo> Permissions { get; set; } = new List<PermissionInfo>();
    }
    /// <summary>
    /// Result of probing a single network endpoint from inside the Config Server's security context.
    /// </summary>
    public class EndpointReachabilityResult
    {
        public string Host { get; set; }
        public int Port { get; set; }
        public string Scheme { get; set; }
        public string Reason { get; set; }
        /// <summary>
        /// Written as the member name, so renaming an EndpointCategory member changes the value on
        /// the wire.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public EndpointCategory Category { get; set; }
        public bool IsCritical { get; set; }

        /// <summary>
        /// Outcome of the probe. Serialized as a string.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public EndpointReachabilityStatus Status { get; set; }

        /// <summary>
        /// Human-readable detail, for example the HTTP status code or exception message.
        /// </summary>
        public string Detail { get; set; }

        /// <summary>
        /// Round-trip time in milliseconds for reachable endpoints. Null when unknown.
        /// </summary>
        public long? LatencyMs { get; set; }

        /// <summary>
        /// True when the request was routed through the configured proxy server.
        /// </summary>
        public bool ViaProxy { get; set; }

        [JsonIgnore]
        public bool IsFailure
        {
            // Only these two statuses count as failures. IsReachable checks Reachable alone, so
            // any other status counts as neither.
            get { return Status == EndpointReachabilityStatus.Unreachable || Status == EndpointReachabilityStatus.Degraded; }
        }

        [JsonIgnore]
        public bool IsReachable
        {
            get { return Status == EndpointReachabilityStatus.Reachable; }
        }

        [JsonIgnore]
        public string Address
        {
            // Joined without brackets, e.g. "example.com:443".
            get { return string.Format("{0}:{1}", Host, Port); }
        }

        [JsonIgnore]
        public string StatusDisplay
        {
            get { return Status.ToString(); }
        }
        
        [JsonIgnore]
        public string CategoryDisplay
        {
            get { return GetCategoryDisplayName(Category); }
        }
        
        /// <summary>
        /// Unlisted categories fall back to the enum member name, so new members still display.
        /// </summary>
        public static string GetCategoryDisplayName(EndpointCategory category)
        {
            switch (category)
            {
                case EndpointCategory.Catalog:
                    return "Catalog download";
                case EndpointCategory.Content:
                    return "Icons, scripts and other resources";
                case EndpointCategory.Licensing:
                    return "Licensing validation";
                case EndpointCategory.Cloud:
                    return "RallaTix Cloud services";
                case EndpointCategory.CertificateRevocation:
                    return "Certificate revocation (CRL and OCSP)";
                case EndpointCategory.Timestamping:
                    return "Code signing timestamping";
                default:
                    return category.ToString();
            }
        }
    }

    /// <summary>
    /// Full set of network reachability results, for diagnostics.
    /// </summary>
    public class EndpointReachabilityReport
    {
        public DateTime CheckedAtUtc { get; set; }
        public string ServerName { get; set; }
        public List<EndpointReachabilityResult> Results { get; set; } = new List<EndpointReachabilityResult>();

        /// <summary>
        /// True when the probes were routed through the configured proxy server.
        /// </summary>
        public bool ProxyUsed { get; set; }

        /// <summary>
        /// Results whose status is a failure. Empty when everything succeeded.
        /// </summary>
        [JsonIgnore]
        public IEnumerable<EndpointReachabilityResult> Failures
        {
            // A null Results list yields no failures instead of throwing. The query runs again on
            // every access.
            get { return Results?.Where(r => r.IsFailure) ?? Enumerable.Empty<EndpointReachabilityResult>(); }
        }

        /// <summary>
        /// Not marked JsonIgnore, so both flags are serialized; being get-only, they are ignored
        /// when reading.
        /// </summary>
        public bool HasFailures { get { return Failures.Any(); } }
        public bool HasCriticalFailures { get { return Failures.Any(f => f.IsCritical); } }

        /// <summary>
        /// Summary of reachability results.
        /// </summary>
        [JsonIgnore]
        public string Summary
        {
            get
            {
                // Materialized once so the count and the host list come from the same pass.
                var failures = Failures.ToList();
                if (failures.Count == 0)
                {
                    return "All required network endpoints are reachable.";
                }
                // Counts critical and non-critical failures alike, e.g. "2 required network
                // endpoint(s) unreachable: a.example, b.example". A host failing on several ports
                // is listed once per result.
                return string.Format("{0} required network endpoint(s) unreachable: {1}",
                    failures.Count, string.Join(", ", failures.Select(f => f.Host)));
            }
        }

        /// <summary>
        /// Builds a representative sample report for admin-triggered issue email or webhook delivery tests.
        /// </summary>
        public static EndpointReachabilityReport CreateSample(NetworkReachabilityDebugScenario scenario, string serverName, bool proxyUsed)
        {
            // Case-insensitive, matching how endpoint hosts are looked up below. A scenario other
            // than Warning or Failure leaves the set empty, so every endpoint comes back
            // Reachable.
            var unreachableHosts = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            switch (scenario)
            {
                case NetworkReachabilityDebugScenario.Warning:
                    unreachableHosts.Add(VELVEREN_CONTENT_HOST);
                    unreachableHosts.Add(VELVEREN_SIGNALR_EU_HOST);
                    unreachableHosts.Add(DIGICERT_OCSP_HOST);
                    break;
                case NetworkReachabilityDebugScenario.Failure:
                    unreachableHosts.Add(VELVEREN_CATALOG_HOST);
                    unreachableHosts.Add(VELVEREN_LICENSING_HOST);
                    unreachableHosts.Add(DIGICERT_CRL3_HOST);
                    break;
            }

            return new EndpointReachabilityReport
            {
                CheckedAtUtc = DateTime.UtcNow,
                ServerName = serverName,
                ProxyUsed = proxyUsed,
                Results = RequiredNetworkEndpoints.Select(endpoint =>
                {
                    // Names absent from RequiredNetworkEndpoints have no effect, and every port of
                    // a listed host is marked unreachable.
                    bool isUnreachable = unreachableHosts.Contains(endpoint.Host);
                    return new EndpointReachabilityResult
                    {
                        Host = endpoint.Host,
                        Port = endpoint.Port,
                        Scheme = endpoint.Scheme,
                        Reason = endpoint.Reason,
                        Category = endpoint.Category,
                        IsCritical = endpoint.IsCritical,
                        Status = isUnreachable
                            ? EndpointReachabilityStatus.Unreachable
                            : EndpointReachabilityStatus.Reachable,
                        Detail = isUnreachable
                            ? "Sample: the remote name could not be resolved (Debug Tools test message)"
                            : "Sample: HTTP 200 (Debug Tools test message)",
                        LatencyMs = isUnreachable ? null : 42,
                        ViaProxy = proxyUsed
                    };
                }).ToList()
            };
        }
    }

    /// <summary>
    /// Represents the result of sending a sample network reachability debug email and webhook notifications.
    /// </summary>
    public class NetworkReachabilityDebugSendResult
    {
        /// <summary>
        /// Written as the member name, which is also the text Summary shows.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public NetworkReachabilityDebugScenario Scenario { get; set; }

        public bool EmailSent { get; set; }
        public string EmailMessage { get; set; }

        public int WebhooksSent { get; set; }
        public string WebhookMessage { get; set; }

        [JsonIgnore]
        public string Summary
        {
            get
            {
                string emailStatus = EmailSent ? "Email report: sent." : $"Email report: not sent. {EmailMessage}";
                // When none were sent, WebhookMessage always follows; when some were sent, it is
                // appended only if non-empty.
                string webhookStatus = WebhooksSent > 0
                    ? $"Webhook notifications: sent to {WebhooksSent} webhook(s).{(string.IsNullOrEmpty(WebhookMessage) ? string.Empty : " " + WebhookMessage)}"
                    : $"Webhook notifications: not sent. {WebhookMessage}";
                // Uses a bare \n line break, not Environment.NewLine.
                return $"{Scenario} sample network reachability report\n\n{emailStatus}\n{webhookStatus}";
            }
        }
    }
}
