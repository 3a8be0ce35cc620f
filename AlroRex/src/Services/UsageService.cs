using AlroRex.ConfigApi.Client;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia.Licensing;
using TordeNia.Telemetry;
using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using velveren.usage.common;

namespace AlroRex.Services
{
    /// <summary>
    /// Sends the heartbeat (pulse) and the publisher usage to the customer portal on the licence
    /// server, nothing without a valid licence ID or in limited trial; the full snapshot goes to the
    /// usage collector when the licence's usage_telem feature is on.
    /// </summary>
    public class UsageService : IUsageService
    {
        private readonly ICustomerPortalApiClient _portalClient;
        private readonly ILicenseService _licenseService;
        private readonly IUsageClient _usageClient;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly VelverenLogger _logger;

        public UsageService(
            ICustomerPortalApiClient portalClient,
            ILicenseService licenseService,
            IUsageClient usageClient,
            IFeatureManagerService featureManagerService,
            ILoggerFactory loggerFactory)
        {
            _portalClient = portalClient;
            _licenseService = licenseService;
            _usageClient = usageClient;
            _featureManagerService = featureManagerService;
            _logger = loggerFactory?.CreateInstance(nameof(UsageService));
        }

        public async Task<TelemetrySendOutcome> SendHeartbeatAsync(DateTime heartbeat)
        {
            License license = await GetSendingLicenseAsync().ConfigureAwait(false);
            if (license == null)
            {
                return TelemetrySendOutcome.Rejected;
            }
            try
            {
                using (HttpResponseMessage response = await _portalClient.PulseAsync(WebUtility.UrlEncode(license.ID), CancellationToken.None).ConfigureAwait(false))
                {
                    TelemetrySendOutcome outcome = ToOutcome(response.StatusCode);
                    _logger?.LogDebug($"Heartbeat of {heartbeat:o}: HTTP {(int)response.StatusCode} ({outcome}).");
                    return outcome;
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while sending the heartbeat", ex);
                return TelemetrySendOutcome.TransientFailure;
            }
        }

        public async Task<bool> SendUsageAsync(PublisherUsage publisherUsage)
        {
            if (await GetSendingLicenseAsync().ConfigureAwait(false) == null)
            {
                return false;
            }
            try
            {
                using (HttpResponseMessage response = await _portalClient.SendUsageAsync(publisherUsage, CancellationToken.None).ConfigureAwait(false))
                {
                    return response.IsSuccessStatusCode;
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while sending the publisher usage", ex);
                return false;
            }
        }

        public async Task SendUsageDetailsAsync(PublisherUsage publisherUsage)
        {
            if (!await UsageTelemetryRegistration.IsUsageEnabledAsync(_featureManagerService).ConfigureAwait(false))
            {
                _logger?.LogDebug("Usage details not sent: the 'usage_telem' licence feature is off.");
                return;
            }
            UsageResult result = await _usageClient.SendAsync(publisherUsage).ConfigureAwait(false);
            _logger?.LogDebug($"Usage details sent: {result}");
        }

        /// <summary>The licence to send for, or null when nothing may be sent.</summary>
        private async Task<License> GetSendingLicenseAsync()
        {
            License license = await _licenseService.GetLicense().ConfigureAwait(false);
            if (license == null || !license.HasValidID || license.IsLimitedTrial)
            {
                _logger?.LogDebug("Usage not sent: no valid licence ID, or limited trial.");
                return null;
            }
            return license;
        }

        private static TelemetrySendOutcome ToOutcome(HttpStatusCode statusCode)
        {
            int code = (int)statusCode;
            if (code >= 200 && code < 300)
            {
                return TelemetrySendOutcome.Accepted;
            }
            // Too many requests, timeouts and server errors may pass on a later try.
            return code == 408 || code == 429 || code >= 500
                ? TelemetrySendOutcome.TransientFailure
                : TelemetrySendOutcome.Rejected;
        }
    }
}
