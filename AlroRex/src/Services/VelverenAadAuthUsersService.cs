/*
 * Fetches a user access token for a customer from the users API, with requests authenticated
 * through the AAD token provider supplied by the base class. The base URI starts from core
 * settings at construction and is replaced by a region-resolved URL whenever cloud configuration
 * changes.
 */
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Users;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    public class VelverenAadAuthUsersService : VelverenCloudService<UsersApiClient, Providers.VelverenAadTokenProvider>, IVelverenAadAuthUsersService<Guid>
    {
        public VelverenAadAuthUsersService(ICoreSettingsService coreSettingsService, HttpClient httpClient, IEventAggregator eventAggregator, ITokenProviderFactory tokenProviderFactory, Func<HttpClient, UsersApiClient> apiClientFactory, IApiVersionOptions apiVersionOptions) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            _apiVersion = apiVersionOptions.UsersApiVersion;

            SetBaseUri(_coreSettingsService.GetCoreSettings().UsersApiBaseUrl);
        }

        public async Task<string> GetUserAccessTokenAsync(Guid customerId, CancellationToken cancellationToken)
        {
            // The token refresh completes before the request is sent, and the same cancellation
            // token covers both steps.
            await RefreshToken(cancellationToken);

            return await _apiClient.InternalTokenAsync(customerId, _apiVersion, cancellationToken);
        }

        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            var regionResolvedUrl = ResolveRegionUrl(cloudConfigDto, GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl);
            SetBaseUri(regionResolvedUrl);

            // When the cloud config reports it is not configured, the held token is dropped after
            // the URI switch.
            if (!cloudConfigDto.IsConfigured)
            {
                ClearToken();
            }
        }
    }
}
