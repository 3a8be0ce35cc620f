/*
 * Requests publisher access tokens from the users API through a base class paired with
 * NoOpTokenProvider. Like the AAD variant, its base URI comes from core settings at construction
 * and then follows the region resolved from each cloud config update.
 */
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Users;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Providers.Interfaces;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    public class VelverenAnonAuthUsersService : VelverenCloudService<UsersApiClient, NoOpTokenProvider>, IVelverenAnonAuthUsersService
    {
        public VelverenAnonAuthUsersService(ICoreSettingsService coreSettingsService, HttpClient httpClient, IEventAggregator eventAggregator, ITokenProviderFactory tokenProviderFactory, Func<HttpClient, UsersApiClient> apiClientFactory, IApiVersionOptions apiVersionOptions) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            // The API version is read from the inherited _apiVersionOptions field and sent with
            // every publisher token request.
            _apiVersion = _apiVersionOptions.UsersApiVersion;

            SetBaseUri(_coreSettingsService.GetCoreSettings().UsersApiBaseUrl);
        }

        public async Task<GetPublisherAccessTokenResponseModel> GetPublisherAccessTokenAsync(GetPublisherAccessTokenRequestModel body, CancellationToken cancellationToken)
        {
            // No token refresh precedes this call, unlike GetUserAccessTokenAsync in the AAD
            // service; the request body is passed through unchanged.
            return await _apiClient.PublisherTokenAsync(_apiVersion, body, cancellationToken);
        }

        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            var regionResolvedUrl = ResolveRegionUrl(cloudConfigDto, GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl);
            SetBaseUri(regionResolvedUrl);

            // ClearToken runs when configuration is missing, keeping the same update sequence as
            // the AAD service.
            if (!cloudConfigDto.IsConfigured)
            {
                ClearToken();
            }
        }
    }
}
