/*
 * Wraps the users API client to exchange a publisher token request for a publisher access token,
 * using the no-op token provider type. The constructor takes the users API version and an initial
 * base URL from settings, and cloud configuration updates switch the client to the region-resolved
 * users URL.
 */
using AlroRex.Events;
using AlroRex.Providers;
using AlroRex.Services.Interfaces;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

using AlroRex.Cloud.Api.Users;
using AlroRex.Cloud.Api.Geo;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Services.Configuration;
using AlroRex.Factories.Interfaces;

namespace AlroRex.Services;

public class VelverenAnonAuthUsersService
    : VelverenCloudService<UsersApiClient, NoOpTokenProvider>, IVelverenAnonAuthUsersService
{
    public VelverenAnonAuthUsersService(ICoreSettingsService coreSettingsService,
                                    HttpClient httpClient,
                                    IEventAggregator eventAggregator,
                                    ITokenProviderFactory tokenProviderFactory,
                                    Func<HttpClient, UsersApiClient> apiClientFactory,
                                    IApiVersionOptions apiVersionOptions)
        : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
    {
        _apiVersion = _apiVersionOptions.UsersApiVersion;
        SetBaseUri(_coreSettingsService.GetCoreSettings().UsersApiBaseUrl);
    }

    public async Task<GetPublisherAccessTokenResponseModel> GetPublisherAccessTokenAsync(GetPublisherAccessTokenRequestModel body,
                                                                                         CancellationToken cancellationToken)
    {
        // Unlike the other cloud services here, no RefreshToken call comes before this request,
        // and the request body is passed through unchanged with the users API version.
        var accessToken = await _apiClient.PublisherTokenAsync(
            _apiVersion,
            body,
            cancellationToken);

        return accessToken;
    }

    public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
    {
        SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl));
        // A configured update only changes the base URL, while an unconfigured one also clears the
        // token.
        if (!cloudConfigDto.IsConfigured)
            ClearToken();
    }
}
