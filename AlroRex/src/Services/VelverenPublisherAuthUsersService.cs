/*
 * Users API service that reports and tests the publisher connection. GetPublisherConnectionAsync
 * combines a token check with connection details read from core settings.
 * TestPublisherConnectionAsync drops the current token first, so its check does not rest on a
 * token held from before. Config updates repoint the client to the region's users URL and clear
 * the token when the configuration is not set up.
 */
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using TordeNia;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Settings;
using AlroRex.Cloud.Api.Users;
using AlroRex.Cloud.Api.Geo;
using static AlroRex.Cloud.Api.Geo.GeoApiClientExtension;

namespace AlroRex.Services
{
    public class VelverenPublisherAuthUsersService : VelverenCloudService<UsersApiClient, VelverenPublisherTokenProvider>, IVelverenPublisherAuthUsersService
    {
        public VelverenPublisherAuthUsersService(ICoreSettingsService coreSettingsService,
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            Func<HttpClient, UsersApiClient> apiClientFactory,
            IApiVersionOptions apiVersionOptions) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            // The version comes from the options and the starting URL from core settings; a later
            // config update can replace the URL with a region URL.
            _apiVersion = apiVersionOptions.UsersApiVersion;
            SetBaseUri(_coreSettingsService.GetCoreSettings().UsersApiBaseUrl);
        }
        public async Task<PublisherConnection> GetPublisherConnectionAsync(CancellationToken cancellationToken)
        {
            // IsConnected turns provider failures into false, so a failure appears here as
            // Connected = false while the settings fields are still filled in.
            var connected = await IsConnected(cancellationToken).ConfigureAwait(false);
            var coreSettings = _coreSettingsService.GetCoreSettings();
            return new PublisherConnection()
            {
                Connected = connected,
                CloudConnectionName = coreSettings.ConnectionName,
                PublicKey1 = coreSettings.PublicKey1,
                PublicKey2 = coreSettings.PublicKey2,
                CustomerId = coreSettings.CustomerId,
                AutoCleared = coreSettings.CloudConnectionAutoCleared,
                ConnectionId = AlroRex.Telemetry.Telemetry.GetMachineIdentifier(),
            };
        }
        
        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            // When the region has no users URL, SetBaseUri receives null and keeps the current
            // base URL, but the configured check below still runs.
            SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiServiceUrl.usersBaseUrl));
            if (cloudConfigDto.IsConfigured == false)
            {
                ClearToken();
            }
        }

        public async Task<bool> TestPublisherConnectionAsync(CancellationToken cancellationToken)
        {
            // Clearing the header and the provider's token first means the following check needs a
            // new token request instead of reporting one held earlier.
            ClearToken();
            //test publisherconnection
            return await IsConnected(cancellationToken).ConfigureAwait(false);
        }
    }
}
