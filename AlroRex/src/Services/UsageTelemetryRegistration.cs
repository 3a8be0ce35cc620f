/*
 * Registers a singleton usage client for dependency injection and builds its UsageOptions from
 * core settings and local-machine registry values each time the client asks. The license-server
 * flag picks the staging or production product id and telemetry key. The license key becomes the
 * caller id only when it validates. The version comes from the registry or the entry assembly, and
 * the endpoint from a registry override or the production host. The edge API key is looked up only
 * for the public development host. IsUsageEnabledAsync separately gates usage on cached feature
 * flags, with the kill flag winning.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using velveren.usage.common;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Licensing;

namespace AlroRex.Services
{
    /// <summary>
    /// DI wiring for publisher usage telemetry.
    ///
    /// Registers an <see cref="IUsageClient"/> that forwards to <see cref="UsageClient"/>. The caller id is the
    /// license key when it is a valid caller id, otherwise the sentinel <c>unlicensed</c>.
    ///
    /// Endpoint override: the <c>UsageTelemetryEndpoint</c> registry value selects an alternate collector URL;
    /// an HTTP URL allows insecure transport. The <c>UsageTelemetryEdgeApiKey</c> registry value is only read
    /// when the endpoint is the public development host.
    /// </summary>
    public static class UsageTelemetryRegistration
    {
        private const int PublisherProductionProductId = 18449070;
        private const string PublisherProductionTelemetryKey = "<production-telemetry-key>";
        private const int PublisherStagingProductId = 19930953;
        private const string PublisherStagingTelemetryKey = "<staging-telemetry-key>";
        /// <summary>
        /// Per-request size limit handed to the client: 524288 bytes, i.e. 512 KiB.
        /// </summary>
        private const int PublisherMaxRequestBytes = 524288;

        internal const string UsageEndpointRegistryValue = "UsageTelemetryEndpoint";

        /// <summary>
        /// Registry name for the usage collector's edge API key header.
        /// </summary>
        internal const string UsageEdgeApiKeyRegistryValue = "UsageTelemetryEdgeApiKey";
        private const string PublisherUsageProductionHost = "usage.collector.example";

        internal static string UsageEndpointHostForLog
        {
            get { return PublisherUsageProductionHost; }
        }

        /// <summary>
        /// Lets RefreshingUsageClient tell licensed from unlicensed callers in its log line.
        /// </summary>
        internal static string UnlicensedCallerIdValue
        {
            get { return UnlicensedCallerId; }
        }

        private const string UnlicensedCallerId = "unlicensed";
        public const string EnableUsageFeatureName = "usage_telem";
        public const string KillUsageFeatureName = "usage_kill";
        private const string VersionRegistryValue = "Version";

        /// <summary>
        /// Always returns a completed task; a null service, a throwing lookup, or an absent or
        /// disabled enable flag all yield false.
        /// </summary>
        public static Task<bool> IsUsageEnabledAsync(IFeatureManagerService featureManagerService)
        {
            if (featureManagerService == null)
            {
                return Task.FromResult(false);
            }

            try
            {
                // A null cache is treated as an empty list, which ends in false.
                var enablements = featureManagerService.GetCachedFeatureEnablement()
                    ?? Enumerable.Empty<FeatureEnablementInfo>();

                // The kill flag is checked first, so it overrides the enable flag when both are
                // on; names match case-insensitively.
                if (enablements.Any(f =>
                        string.Equals(f.Name, KillUsageFeatureName, StringComparison.OrdinalIgnoreCase)
                        && f.IsEnabled))
                {
                    return Task.FromResult(false);
                }

                return Task.FromResult(enablements.Any(f =>
                    string.Equals(f.Name, EnableUsageFeatureName, StringComparison.OrdinalIgnoreCase) && f.IsEnabled));
            }
            catch
            {
                return Task.FromResult(false);
            }
        }

        public static IServiceCollection AddPublisherUsageClient(this IServiceCollection services)
        {
            services.AddHttpClient("velveren.usage").WithProxy(true);

            // One RefreshingUsageClient lives for the container's lifetime, yet settings are
            // reread on each call through the lambda.
            services.AddSingleton<IUsageClient>(provider =>
            {
                var coreSettingsService = provider.GetRequiredService<ICoreSettingsService>();
                var registry = provider.GetRequiredService<IRegistry>();
                var httpClientFactory = provider.GetRequiredService<IHttpClientFactory>();
                // GetService rather than GetRequiredService: a missing logger yields null, which
                // the client tolerates.
                var logger = provider.GetService<ILogger<UsageClient>>();

                return new RefreshingUsageClient(
                    () => BuildUsageOptions(coreSettingsService, registry),
                    httpClientFactory,
                    logger);
            });

            return services;
        }

        private static UsageOptions BuildUsageOptions(ICoreSettingsService coreSettingsService, IRegistry registry)
        {
            return BuildUsageOptions(coreSettingsService, registry, PelbeFen.Enums.IsUsingStagingLicenseServer);
        }

        /// <summary>
        /// Takes the staging flag explicitly, so either product id and telemetry key pair can be
        /// built without the global flag.
        /// </summary>
        internal static UsageOptions BuildUsageOptions(
            ICoreSettingsService coreSettingsService,
            IRegistry registry,
            bool isUsingStagingLicenseServer)
        {
            var settings = coreSettingsService.GetCoreSettings();
            // Any key that UsageValidation rejects is replaced by the unlicensed sentinel rather
            // than failing the build.
            var callerId = UsageValidation.IsValidCallerId(settings.LicenseKey)
                ? settings.LicenseKey
                : UnlicensedCallerId;

            // Resolved before the edge key because that lookup depends on the endpoint's host.
            var endpoint = ResolveEndpoint(registry, out var allowInsecureTransport);

            return new UsageOptions
            {
                ProductId = isUsingStagingLicenseServer ? PublisherStagingProductId : PublisherProductionProductId,
                TelemetryKey = isUsingStagingLicenseServer ? PublisherStagingTelemetryKey : PublisherProductionTelemetryKey,
                CallerId = callerId,
                Version = ResolveSemanticVersion(registry),
                MaxRequestBytes = PublisherMaxRequestBytes,
                Endpoint = endpoint,
                AllowInsecureTransport = allowInsecureTransport,
                EdgeApiKey = ResolveEdgeApiKey(registry, endpoint)
            };
        }

        private static string ResolveSemanticVersion(IRegistry registry)
        {
            // A missing value defaults to empty, which fails the whitespace check and leads to the
            // assembly fallback.
            var registryVersion = registry.GetRegistryValueOrDefault(VersionRegistryValue, string.Empty, RegistryBaseKey.LocalMachine);

            // Example: '  4.2.7.1234 ' trims and parses to 4.2.7.1234, reported as '4.2.7'; '4'
            // alone fails Version.TryParse and falls back.
            if (!string.IsNullOrWhiteSpace(registryVersion)
                && Version.TryParse(registryVersion.Trim(), out var parsed))
            {
                return ToSemanticVersion(parsed);
            }

            // The entry assembly can be null, for instance when called from unmanaged code; the
            // executing assembly then covers it.
            var fallbackAssembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            return ToSemanticVersion(fallbackAssembly.GetName().Version);
        }

        /// <summary>
        /// Drops the revision. Absent Version components are -1, so Math.Max clamps them:
        /// Version(2,5) has Build -1 and becomes '2.5.0'.
        /// </summary>
        private static string ToSemanticVersion(Version version)
        {
            if (version == null)
            {
                return "0.0.0";
            }

            var major = Math.Max(version.Major, 0);
            var minor = Math.Max(version.Minor, 0);
            var build = Math.Max(version.Build, 0);
            return $"{major}.{minor}.{build}";
        }

        private static Uri ResolveEndpoint(IRegistry registry, out bool allowInsecureTransport)
        {
            allowInsecureTransport = false;

            var configured = registry.GetRegistryValueOrDefault(UsageEndpointRegistryValue, string.Empty, RegistryBaseKey.LocalMachine);

            // Only absolute URIs are accepted; a relative or malformed value falls back to the
            // production endpoint without any error.
            if (!string.IsNullOrWhiteSpace(configured)
                && Uri.TryCreate(configured.Trim(), UriKind.Absolute, out var parsed))
            {
                // True only for the http scheme; https or any other scheme keeps it false.
                allowInsecureTransport = string.Equals(parsed.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase);
                return parsed;
            }

            return UsageEndpoints.Public(PublisherUsageProductionHost);
        }

        /// <summary>
        /// Resolves the edge API key header. Sent only to the public development endpoint's host;
        /// all other endpoints never receive it.
        /// </summary>
        private static string ResolveEdgeApiKey(IRegistry registry, Uri endpoint)
        {
            // Host comparison is case-insensitive and ignores scheme and port, so both http and
            // https URLs to the development host qualify.
            if (endpoint == null || !string.Equals(endpoint.Host, UsageEndpoints.PublicDevelopment.Host, StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            var configured = registry.GetRegistryValueOrDefault(UsageEdgeApiKeyRegistryValue, string.Empty, RegistryBaseKey.LocalMachine);
            // A missing or whitespace-only value yields null, the same as no key.
            if (!string.IsNullOrWhiteSpace(configured))
            {
                return configured.Trim();
            }

            return null;
        }
    }
}
