/*
 * Turns a mutable UsageOptions into a read-only snapshot whose setters are private. Create copies
 * and trims the raw values and then checks them in a fixed order. It throws
 * UsageConfigurationException at the first failure, with version, endpoint and headers resolved
 * last by helper methods. ForLegacyClient builds the same shape from loose legacy parameters
 * without those checks: it silently drops unusable headers and fills in the widest limits Create
 * would accept. ReservedHeaders, IsReserved and ContainsControlCharacter are shared by the header
 * handling of both paths.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace velveren.usage.common
{
    /// <summary>
    /// The immutable configuration a <see cref="IUsageClient"/> actually sends with — the product of
    /// <see cref="UsageOptions.Validate"/>. Read it from <see cref="IUsageClient.Options"/> to log which stream an
    /// application sends to, without holding a reference to the mutable options object.
    /// </summary>
    public sealed class ValidatedUsageOptions
    {
        /// <summary>
        /// This matches the named client that AddVelverenUsage registers. ForLegacyClient sets it
        /// to an empty string.
        /// </summary>
        public string HttpClientName { get; private set; } = "velveren.usage";
        /// <summary>
        /// The constructor is private, so instances come only from Create or ForLegacyClient. The
        /// string defaults here mean every one of these string properties is non-null before an
        /// object initializer overwrites them.
        /// </summary>
        private ValidatedUsageOptions()
        {
            ProductId                   = 0;
            ProductIdHeaderValue        = string.Empty;
            TelemetryKey                = string.Empty;
            CallerId                    = string.Empty;
            Version                     = string.Empty;
            Endpoint                    = null;
            AdditionalHeaders           = Array.Empty<KeyValuePair<string, string>>();
        }
        /// <summary>The validated product id, exactly as configured.</summary>
        public int ProductId { get; private set; }

        /// <summary>
        /// The product id as it will be sent in the <c>pid</c> header, culture-independent.
        /// </summary>
        public string ProductIdHeaderValue { get; private set; }

        /// <summary>The validated per-stream telemetry key, sent as <c>X-VELVEREN-Telemetry-Key</c>.</summary>
        public string TelemetryKey { get; private set; }
        public string CallerId { get; private set; }
        public string Version { get; private set; }
        public Uri Endpoint    { get; private set; }
        /// <summary>
        /// Null when the configured value is blank; otherwise the trimmed value.
        /// </summary>
        public string EdgeApiKey { get; private set; }
        public TimeSpan Timeout { get; private set; }
        public int MaxRequestBytes { get; private set; }
        public int MaxPayloadDepth { get; private set; }
        /// <summary>
        /// Zero is allowed and, per the validation message, means the cooldown is disabled.
        /// ForLegacyClient always uses zero.
        /// </summary>
        public TimeSpan OfflineCooldown { get; private set; }
        /// <summary>
        /// Must be at least 1, with no upper bound. ForLegacyClient uses int.MaxValue.
        /// </summary>
        public int OfflineFailureThreshold { get; private set; }
        public bool CaptureRecordId { get; private set; }
        /// <summary>
        /// Null when blank; otherwise trimmed.
        /// </summary>
        public string? UserAgent { get; private set; }

        /// <summary>
        /// The validated <see cref="UsageOptions.DefaultHeaders"/>. Never contains a reserved header
        /// (<c>pid</c>, <c>X-VELVEREN-Telemetry-Key</c>, <c>X-Api-Key</c>, <c>Content-Type</c>, <c>Content-Length</c>, <c>Host</c>).
        /// </summary>
        public IReadOnlyList<KeyValuePair<string, string>> AdditionalHeaders { get; private set; }

        /// <summary>
        /// Checks run in this order: product id, telemetry key, caller id, version, endpoint,
        /// timeout, request bytes, depth, cooldown, failure threshold, headers. When several
        /// settings are wrong, only the first failure in that order is reported.
        /// </summary>
        internal static ValidatedUsageOptions Create( UsageOptions options )
        {
            if ( options == null )
            {
                throw new ArgumentNullException( nameof( options ) );
            }

            // Values are trimmed before any check, so a TelemetryKey of "  k1 " is stored and
            // checked as "k1", and a key that is only whitespace becomes empty. Version, Endpoint
            // and AdditionalHeaders are filled in later by helpers that can throw.
            var validated = new ValidatedUsageOptions
            {
                ProductId                   = options.ProductId,
                ProductIdHeaderValue        = options.ProductId.ToString( CultureInfo.InvariantCulture ),
                TelemetryKey                = options.TelemetryKey?.Trim() ?? string.Empty,
                CallerId                    = options.CallerId?.Trim() ?? string.Empty,
                EdgeApiKey                  = string.IsNullOrWhiteSpace( options.EdgeApiKey ) ? null : options.EdgeApiKey.Trim(),
                Timeout                     = options.Timeout,
                MaxRequestBytes             = options.MaxRequestBytes,
                MaxPayloadDepth             = options.MaxPayloadDepth,
                OfflineCooldown             = options.OfflineCooldown,
                OfflineFailureThreshold     = options.OfflineFailureThreshold,
                CaptureRecordId             = options.CaptureRecordId,
                UserAgent                   = string.IsNullOrWhiteSpace( options.UserAgent ) ? null : options.UserAgent.Trim(),
            };

            if ( !UsageValidation.IsValidProductId( validated.ProductId ) )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.ProductId )} must be the positive product id (pid) allocated for your telemetry stream, but was {validated.ProductId}." );
            }

            /* Required, with no default: an absent or wrong key is answered with 403. */
            if ( validated.TelemetryKey.Length == 0 )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.TelemetryKey )} is required. Every stream is configured with a per-product key that must be sent in the 'X-VELVEREN-Telemetry-Key' header; without it the service answers HTTP 403. Load it from configuration or your secret store — never hard-code it." );
            }

            // The check runs on the trimmed value, so surrounding spaces never make an id invalid
            // on their own.
            if ( !UsageValidation.IsValidCallerId( validated.CallerId ) )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.CallerId )} must be 1-{50} characters of letters, digits, hyphens, or curly braces (a GUID in either form is valid), but was '{validated.CallerId}'." );
            }

            validated.Version = ResolveVersion( options.Version );
            validated.Endpoint = ValidateEndpoint( options );

            // Both bounds are inclusive: 100ms and 60s pass, while 99ms or 61s throw.
            if ( validated.Timeout < TimeSpan.FromMilliseconds( 100 ) || validated.Timeout > TimeSpan.FromSeconds( 60 ) )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.Timeout )} must be between 100ms and 60s, but was {validated.Timeout}. Telemetry is fire-and-forget; a long timeout only delays the caller." );
            }

            // This is an inclusive range of 1 to 1,048,576 (1024 * 1024). For example, 4096 passes
            // and 0 throws.
            if ( validated.MaxRequestBytes <1 || validated.MaxRequestBytes > 1024 * 1024 )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.MaxRequestBytes )} must be between 1 and {1024 * 1024}, but was {validated.MaxRequestBytes}. It must not exceed the maxSize the telemetry team configured for your stream (default {4096})." );
            }

            // This is an inclusive range of 1 to 64. For example, 10 passes and 65 throws.
            if ( validated.MaxPayloadDepth < 1 || validated.MaxPayloadDepth > 64 )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.MaxPayloadDepth )} must be between 1 and {64}, but was {validated.MaxPayloadDepth}. It must not exceed the maxDepth configured for your stream (default {10})." );
            }

            // TimeSpan.Zero and exactly one hour both pass; any negative span throws.
            if ( validated.OfflineCooldown < TimeSpan.Zero || validated.OfflineCooldown > TimeSpan.FromHours( 1 ) )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.OfflineCooldown )} must be between zero (disabled) and one hour, but was {validated.OfflineCooldown}." );
            }

            if ( validated.OfflineFailureThreshold < 1 )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.OfflineFailureThreshold )} must be at least 1, but was {validated.OfflineFailureThreshold}." );
            }

            // Headers are validated last, so any earlier misconfiguration is reported before a
            // header problem.
            validated.AdditionalHeaders = ValidateHeaders( options.DefaultHeaders );

            return validated;
        }

        /// <summary>
        /// Builds a <see cref="ValidatedUsageOptions"/> from the pieces the legacy client carried (product id, telemetry key,
        /// caller id, version, endpoint, headers). It applies none of the parameter checks <see cref="Create"/> does.
        ///
        /// A <c>X-VELVEREN-Telemetry-Key</c> found in <paramref name="headers"/> is used only when <paramref name="telemetryKey"/>
        /// is blank; an <c>X-Api-Key</c> header becomes the edge API key. Identifying headers (<c>pid</c>, <c>Content-Type</c>,
        /// <c>Content-Length</c>) are never carried over, since the client owns them.
        /// </summary>
        internal static ValidatedUsageOptions ForLegacyClient(
            int productId,
            string? telemetryKey,
            string callerId,
            string version,
            Uri endpoint,
            IDictionary<string, string>? headers )
        {
            // Unlike Create, this path never throws for a bad header. It only filters.
            var additionalHeaders = new List<KeyValuePair<string, string>>();
            string? edgeApiKey = null;

            if ( headers != null )
            {
                foreach ( var pair in headers )
                {
                    // An entry is skipped entirely if its name is blank or its name or value
                    // contains a control character.
                    if ( string.IsNullOrWhiteSpace( pair.Key ) || ContainsControlCharacter( pair.Key ) || ContainsControlCharacter( pair.Value ) )
                    {
                        continue;
                    }

                    // Only the name is trimmed. The value is kept as given.
                    var key = pair.Key.Trim();

                    // Names match case-insensitively after trimming, so "
                    // x-velveren-telemetry-key" is recognised too.
                    if ( string.Equals( key, "X-VELVEREN-Telemetry-Key", StringComparison.OrdinalIgnoreCase ) )
                    {
                        // An explicit parameter wins. With telemetryKey "" and a header value
                        // "abc", the key becomes "abc". Once a non-blank value is set, later
                        // matching entries cannot replace it.
                        telemetryKey = string.IsNullOrWhiteSpace( telemetryKey ) ? pair.Value : telemetryKey;
                    }
                    else if ( string.Equals( key, "X-Api-Key", StringComparison.OrdinalIgnoreCase ) )
                    {
                        // If several names match case-insensitively, the last one enumerated wins.
                        // A blank value ends up as a null EdgeApiKey below.
                        edgeApiKey = pair.Value;
                    }
                    else if ( !string.Equals( key, "Content-Type", StringComparison.OrdinalIgnoreCase ) &&
                              !string.Equals( key, "Content-Length", StringComparison.OrdinalIgnoreCase ) &&
                              !string.Equals( key, "pid", StringComparison.OrdinalIgnoreCase ) )
                    {
                        // Every other header is kept with its trimmed name, and a null value
                        // becomes an empty string.
                        additionalHeaders.Add( new KeyValuePair<string, string>( key, pair.Value ?? string.Empty ) );
                    }
                }
            }

            // The limits are set to the widest values Create accepts: 60s, 1 MiB and depth 64. The
            // offline cooldown is zero, the threshold is int.MaxValue and UserAgent stays null.
            // CallerId and Version are not trimmed or checked.
            return new ValidatedUsageOptions
            {
                ProductId                 = productId,
                ProductIdHeaderValue      = productId.ToString( CultureInfo.InvariantCulture ),
                TelemetryKey              = telemetryKey?.Trim() ?? string.Empty,
                CallerId                  = callerId ?? string.Empty,
                Version                   = version ?? string.Empty,
                Endpoint                  = endpoint,
                EdgeApiKey                = string.IsNullOrWhiteSpace( edgeApiKey ) ? null : edgeApiKey.Trim(),
                HttpClientName            = string.Empty,
                Timeout                   = TimeSpan.FromSeconds( 60 ),
                MaxRequestBytes           = 1024 * 1024,
                MaxPayloadDepth           = 64,
                OfflineCooldown           = TimeSpan.Zero,
                OfflineFailureThreshold   = int.MaxValue,
                CaptureRecordId           = true,
                AdditionalHeaders         = additionalHeaders,
            };
        }

        /// <summary>
        /// These are the headers the client sets itself. ValidateHeaders rejects any of them found
        /// in DefaultHeaders, comparing names case-insensitively through IsReserved.
        /// </summary>
        private static readonly string[] ReservedHeaders =
        {
            "pid",
            "X-VELVEREN-Telemetry-Key",
            "X-Api-Key",
            "Content-Type",
            "Content-Length",
            "Host",
        };

        /// <summary>
        /// This is a linear, ordinal, case-insensitive scan, so "PID" and "content-type" count as
        /// reserved.
        /// </summary>
        private static bool IsReserved( string header )
        {
            foreach ( var reserved in ReservedHeaders )
            {
                if ( string.Equals( header, reserved, StringComparison.OrdinalIgnoreCase ) )
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Resolves the Version sent as the report's <c>version</c>. An explicitly configured value must be a semantic
        /// version; left blank, it falls back to the version resolved from the entry assembly.
        /// </summary>
        private static string ResolveVersion( string configured )
        {
            var normalised = UsageValidation.NormalizeVersion( configured );

            // An empty normalised value means nothing usable was configured, so the version falls
            // back to the entry assembly.
            if ( normalised.Length == 0 )
            {
                var assemblyVersion = UsageValidation.ResolveAssemblyVersion();

                if ( assemblyVersion.Length == 0 )
                {
                    throw new UsageConfigurationException(
                        $"{nameof( UsageOptions.Version )} is required and could not be derived from the entry assembly. Set it to the semantic version of the sending application, for example \"1.2.3\"." );
                }

                // The assembly-derived value is returned as is, without the IsValidVersion check
                // that configured values go through.
                return assemblyVersion;
            }

            if ( !UsageValidation.IsValidVersion( normalised ) )
            {
                // The message quotes the raw configured text rather than the normalised form, so
                // the user sees exactly what they set.
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.Version )} must be a semantic version such as \"1.2.3\" or \"v1.2.3-beta.1\", but was '{configured}'." );
            }

            return normalised;
        }

        /// <summary>
        /// Checks run in this order: presence, absolute form, http or https scheme, no query or
        /// fragment, no embedded credentials, then the plain-HTTP rule. Each failure throws.
        /// </summary>
        private static Uri ValidateEndpoint( UsageOptions options )
        {
            var endpoint = options.Endpoint;

            if ( endpoint == null )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.Endpoint )} is required. Use UsageEndpoints.PublicDevelopment, UsageEndpoints.Public(host), UsageEndpoints.InCluster(namespace), or an absolute URL for your deployment." );
            }

            if ( !endpoint.IsAbsoluteUri )
            {
                throw new UsageConfigurationException( $"{nameof( UsageOptions.Endpoint )} must be an absolute URL, but was '{endpoint}'." );
            }

            var isHttps = string.Equals( endpoint.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase );
            var isHttp = string.Equals( endpoint.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase );

            if ( !isHttps && !isHttp )
            {
                throw new UsageConfigurationException( $"{nameof( UsageOptions.Endpoint )} must use http or https, but was '{endpoint.Scheme}'." );
            }

            if ( !string.IsNullOrEmpty( endpoint.Query ) || !string.IsNullOrEmpty( endpoint.Fragment ) )
            {
                throw new UsageConfigurationException( $"{nameof( UsageOptions.Endpoint )} must not carry a query string or fragment, but was '{endpoint}'." );
            }

            if ( !string.IsNullOrEmpty( endpoint.UserInfo ) )
            {
                throw new UsageConfigurationException( $"{nameof( UsageOptions.Endpoint )} must not embed credentials, but was '{endpoint}'." );
            }

            /* Telemetry is bearer-credentialed, so plain HTTP is refused outright unless the
             * endpoint clearly addresses this host or the cluster's own network. */
            if ( isHttp && !options.AllowInsecureTransport && !IsPrivateEndpoint( endpoint ) )
            {
                throw new UsageConfigurationException(
                    $"{nameof( UsageOptions.Endpoint )} '{endpoint}' uses plain HTTP. Telemetry must be sent over HTTPS outside loopback and in-cluster addresses; set {nameof( UsageOptions.AllowInsecureTransport )} only for a deliberate, isolated test deployment." );
            }

            // The endpoint is returned unchanged, with its path kept.
            return endpoint;
        }

        private static bool IsPrivateEndpoint( Uri endpoint )
        {
            return endpoint.IsLoopback ||
                   endpoint.Host.EndsWith( ".svc.cluster.local", StringComparison.OrdinalIgnoreCase ) ||
                   endpoint.Host.EndsWith( ".svc", StringComparison.OrdinalIgnoreCase ) ||
                   ( endpoint.HostNameType == UriHostNameType.Dns && endpoint.Host.IndexOf( '.' ) < 0 );
        }

        /// <summary>
        /// Unlike ForLegacyClient, any bad entry here throws instead of being skipped. A null or
        /// empty dictionary yields an empty array.
        /// </summary>
        private static IReadOnlyList<KeyValuePair<string, string>> ValidateHeaders( IDictionary<string, string>? headers )
        {
            if ( headers == null || headers.Count == 0 )
            {
                return Array.Empty<KeyValuePair<string, string>>();
            }

            var validated = new List<KeyValuePair<string, string>>( headers.Count );

            foreach ( var pair in headers )
            {
                // Per entry, the name is checked for blankness first, then for being reserved,
                // then the name and value for control characters.
                if ( string.IsNullOrWhiteSpace( pair.Key ) )
                {
                    throw new UsageConfigurationException( $"{nameof( UsageOptions.DefaultHeaders )} contains an entry with an empty header name." );
                }

                if ( IsReserved( pair.Key ) )
                {
                    throw new UsageConfigurationException(
                        $"{nameof( UsageOptions.DefaultHeaders )} must not set '{pair.Key}' — the client owns that header. Use TelemetryKey or EdgeApiKey for the key headers." );
                }

                if ( ContainsControlCharacter( pair.Key ) || ContainsControlCharacter( pair.Value ) )
                {
                    throw new UsageConfigurationException( $"{nameof( UsageOptions.DefaultHeaders )} entry '{pair.Key}' contains a control character." );
                }

                // The name is stored trimmed. The value keeps its surrounding whitespace, and null
                // becomes an empty string.
                validated.Add( new KeyValuePair<string, string>( pair.Key.Trim(), pair.Value ?? string.Empty ) );
            }

            return validated;
        }

        /// <summary>
        /// Null or empty text counts as clean. Otherwise, any char.IsControl character fails the
        /// check, including CR, LF and tab.
        /// </summary>
        private static bool ContainsControlCharacter( string? value )
        {
            if ( string.IsNullOrEmpty( value ) )
            {
                return false;
            }

            foreach ( var ch in value )
            {
                if ( char.IsControl( ch ) )
                {
                    return true;
                }
            }

            return false;
        }
    }
}
