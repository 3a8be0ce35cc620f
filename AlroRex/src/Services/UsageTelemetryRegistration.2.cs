/*
 * Decides whether usage telemetry may be sent and registers a usage client whose options are
 * rebuilt from a delegate. IsUsageEnabledAsync first checks an app-level disable flag and only
 * then looks for the usage feature in the server's feature list; any failure counts as disabled.
 * BuildUsageOptions picks the product id and key pair by the staging flag, uses the license key as
 * caller id only if it is valid, and reads the version, endpoint and edge key from LocalMachine
 * registry values. The endpoint is resolved before the edge key because the key is only read for
 * one particular host.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using velveren.usage.common;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using MsRegistryKeyEnums = PelbeFen.Enums;

namespace AlroRex.Services
{
    /// <summary>
    /// Registers the VELVEREN usage client for the Publisher. The usage feature
    /// flag gates whether the app may send anonymous telemetry.
    /// </summary>
    public static class UsageTelemetryRegistration
    {
        /// <summary>
        /// The staging and production id and key constants are chosen as pairs by the same flag in
        /// BuildUsageOptions.
        /// </summary>
        private const int PublisherProductionProductId = 18449070;
        private const string PublisherProductionTelemetryKey = "<production-telemetry-key>";
        private const int PublisherStagingProductId = 19930953;
        private const string PublisherStagingTelemetryKey = "<staging-telemetry-key>";
        /// <summary>
        /// This is 512 KiB (512 × 1024), passed to the client as MaxRequestBytes.
        /// </summary>
        private const int PublisherMaxRequestBytes = 524288;
        internal const string UsageEndpointRegistryValue = "UsageTelemetryEndpoint";
        internal const string UsageEdgeApiKeyRegistryValue = "UsageTelemetryEdgeApiKey";
        private const string PublisherUsageProductionHost = "telemetry.publisher.example";
        private const string UnlicensedCallerId = "unlicensed";
        public const string EnableUsageFeatureName = "usage_telem";
        private const string VersionRegistryValue = "Version";

        internal static string UsageEndpointHostForLog => PublisherUsageProductionHost;

        internal static string UnlicensedCallerIdValue => UnlicensedCallerId;

        /// <summary>
        /// Returns true only when usage telemetry is not disabled at app level
        /// and the license server has enabled the usage feature.
        /// </summary>
        public static async Task<bool> IsUsageEnabledAsync(IFeatureManagerService featureManagerService)
        {
            // A null service means usage is disabled rather than an error.
            if (featureManagerService == null)
            {
                return false;
            }

            // Any exception from either feature query leads to false, so telemetry stays off
            // whenever enablement cannot be determined.
            try
            {
                // If the app-level disable flag is set, the server feature list is never queried.
                bool appLevelDisabled = await featureManagerService
                    .GetFeatureEnablement(MsRegistryKeyEnums.FeatureFlags.DisableTelemUsage)
                    .ConfigureAwait(false);
                if (appLevelDisabled)
                {
                    return false;
                }

                // The feature name is matched case-insensitively and must also be enabled. A null
                // list yields false.
                var enablements = await featureManagerService.GetFeatureEnablement().ConfigureAwait(false);
                return enablements != null
                    && enablements.Any(f =>
                        string.Equals(f.Name, EnableUsageFeatureName, StringComparison.OrdinalIgnoreCase)
                        && f.IsEnabled);
            }
            catch
            {
                return false;
            }
        }

        public static IServiceCollection AddPublisherUsageClient(this IServiceCollection services)
        {
            services.AddHttpClient("velveren.usage").WithProxy(true);
            // The singleton's dependencies are resolved the first time IUsageClient is resolved.
            // The client receives a delegate rather than built options, so settings and the
            // registry are read each time the client invokes it.
            services.AddSingleton<IUsageClient>(provider =>
            {
                var coreSettingsService = provider.GetRequiredService<ICoreSettingsService>();
                var registry = provider.GetRequiredService<IRegistry>();
                var httpClientFactory = provider.GetRequiredService<IHttpClientFactory>();
                // The logger is optional and may be null, while the other three services are
                // required and throw if they are not registered.
                var logger = provider.GetService<ILogger<UsageClient>>();

                return new RefreshingUsageClient(
                    () => BuildUsageOptions(coreSettingsService, registry),
                    httpClientFactory,
                    logger);
            });

            return services;
        }

        private static UsageOptions BuildUsageOptions(
            ICoreSettingsService coreSettingsService,
            IRegistry registry)
        {
            // This overload passes the global staging flag; the internal overload lets a caller
            // supply the flag directly.
            return BuildUsageOptions(
                coreSettingsService,
                registry,
                MsRegistryKeyEnums.IsUsingStagingLicenseServer);
        }

        internal static UsageOptions BuildUsageOptions(
            ICoreSettingsService coreSettingsService,
            IRegistry registry,
            bool isUsingStagingLicenseServer)
        {
            var settings = coreSettingsService.GetCoreSettings();
            // A license key that fails validation is replaced by the fixed unlicensed caller id.
            string callerId = UsageValidation.IsValidCallerId(settings.LicenseKey)
                ? settings.LicenseKey
                : UnlicensedCallerId;

            var endpoint = ResolveEndpoint(registry, out bool allowInsecureTransport);

            return new UsageOptions
            {
                ProductId = isUsingStagingLicenseServer
                    ? PublisherStagingProductId
                    : PublisherProductionProductId,
                TelemetryKey = isUsingStagingLicenseServer
                    ? PublisherStagingTelemetryKey
                    : PublisherProductionTelemetryKey,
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
            string raw = registry.GetRegistryValueOrDefault(
                VersionRegistryValue,
                string.Empty,
                MsRegistryKeyEnums.RegistryBaseKey.LocalMachine);

            if (!string.IsNullOrWhiteSpace(raw) && Version.TryParse(raw.Trim(), out Version parsed))
            {
                return ToSemanticVersion(parsed);
            }

            // The entry assembly can be null, so the executing assembly is used as the fallback.
            var assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            return ToSemanticVersion(assembly.GetName().Version);
        }

        private static string ToSemanticVersion(Version version)
        {
            if (version == null)
            {
                // A missing version is reported as 0.0.0.
                return "0.0.0";
            }

            // Unset Version components are -1, so Max clamps them to 0. For example, Version(2,5)
            // becomes "2.5.0".
            return $"{Math.Max(version.Major, 0)}.{Math.Max(version.Minor, 0)}.{Math.Max(version.Build, 0)}";
        }

        private static Uri ResolveEndpoint(IRegistry registry, out bool allowInsecureTransport)
        {
            allowInsecureTransport = false;
            string raw = registry.GetRegistryValueOrDefault(
                UsageEndpointRegistryValue,
                string.Empty,
                MsRegistryKeyEnums.RegistryBaseKey.LocalMachine);

            // Only an absolute URI overrides the default; relative or malformed values fall
            // through to the production host.
            if (!string.IsNullOrWhiteSpace(raw)
                && Uri.TryCreate(raw.Trim(), UriKind.Absolute, out Uri uri))
            {
                // Insecure transport is allowed only when the override uses the http scheme.
                allowInsecureTransport = string.Equals(
                    uri.Scheme,
                    Uri.UriSchemeHttp,
                    StringComparison.OrdinalIgnoreCase);
                return uri;
            }

            return UsageEndpoints.Public(PublisherUsageProductionHost);
        }

        private static string ResolveEdgeApiKey(IRegistry registry, Uri endpoint)
        {
            // An edge key is only returned for the public development host, so the default
            // production endpoint never carries one.
            if (endpoint == null
                || !string.Equals(
                    endpoint.Host,
                    UsageEndpoints.PublicDevelopment.Host,
                    StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            string raw = registry.GetRegistryValueOrDefault(
                UsageEdgeApiKeyRegistryValue,
                string.Empty,
                MsRegistryKeyEnums.RegistryBaseKey.LocalMachine);

            // A blank registry value gives null; otherwise the value is trimmed.
            return string.IsNullOrWhiteSpace(raw) ? null : raw.Trim();
        }
    }
}
