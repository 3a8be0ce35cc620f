/*
 * Wraps the settings API client for product selections and the publisher migration flag. Each
 * method refreshes the bearer header on the shared HttpClient before calling the client with the
 * settings API version. The selection and migration calls send this machine's identifier as the
 * connection id. The base URL starts from core settings and moves to the regional settings URL on
 * cloud config updates.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Net.Http;
using System;

using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Cloud.Api.Geo;
using static AlroRex.Cloud.Api.Geo.GeoApiClientExtension;

namespace AlroRex.Services
{
    /// <summary>
    /// Product selection and migration settings, keyed by this machine's identifier as the
    /// connection id.
    /// </summary>
    public class VelverenPublisherAuthSettingsService : VelverenCloudService<SettingsApiClient, VelverenPublisherTokenProvider>, IVelverenPublisherAuthSettingsService
    {
        public VelverenPublisherAuthSettingsService(ICoreSettingsService coreSettingsService,
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            Func<HttpClient, SettingsApiClient> apiClientFactory,
            IApiVersionOptions apiVersionOptions) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            // Replaces the base default of "1.0" for every call in this service.
            _apiVersion = apiVersionOptions.SettingsApiVersion;
            // A URL that is not an absolute URI leaves the client's existing base URL in place.
            SetBaseUri(_coreSettingsService.GetCoreSettings().SettingsApiBaseUrl);
        }

        public async Task<IDictionary<string, bool>> GetIntuneProductSelectionSummaryAsync(Guid tenantId, string productIds, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // productIds goes to the client as a single string, just as the caller gave it.
            return await _apiClient.GetIntuneProductSelectionSummaryAsync(tenantId, productIds, _apiVersion, cancellationToken);
        }
        public async Task<bool> SetPublisherProductSelectionsAsync(string environmentId, IEnumerable<AddProductSelectionDto> body, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);
            // The machine identifier goes along as the publisher connection id.
            return await _apiClient.SetPublisherProductSelectionsAsync(AlroRex.Telemetry.Telemetry.GetMachineIdentifier(), environmentId, _apiVersion, body, cancellationToken);
        }
        public async Task EnablePublisherMigrationAsync(string scopeId, CancellationToken cancellationToken)
        {
            // Token refresh ignores the caller's token here, so only the API call can be
            // cancelled.
            await RefreshToken(CancellationToken.None);

            // The machine identifier is read again on each call rather than cached in a field.
            await _apiClient.EnablePublisherMigrationAsync(AlroRex.Telemetry.Telemetry.GetMachineIdentifier(), scopeId, _apiVersion, cancellationToken);
        }
        public async Task UpdateMigrationMigrationAsync(bool migrationEnabled, string scopeId, CancellationToken cancellationToken)
        {
            // The refresh uses CancellationToken.None, so cancelling the caller's token cannot
            // stop it.
            await RefreshToken(CancellationToken.None);

            // The flag and scopeId are passed straight through; the result of the client call is
            // not returned.
            await _apiClient.UpdatePublisherMigrationEnabledAsync(AlroRex.Telemetry.Telemetry.GetMachineIdentifier(), migrationEnabled, scopeId, _apiVersion, cancellationToken);
        }

        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            // A missing regional settings URL keeps the current base URL.
            SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiServiceUrl.settingsBaseUrl));
            if (cloudConfigDto.IsConfigured == false)
            {
                // An unconfigured cloud drops the cached token and the Bearer header, so the next
                // RefreshToken has to fetch a new token.
                ClearToken();
            }
        }
    }
}
