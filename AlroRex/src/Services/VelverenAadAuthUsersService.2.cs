/*
 * Wraps the users API client to fetch an internal access token for a customer, authorizing through
 * the token provider type passed to its base class. The constructor fixes the users API version
 * and an initial base URL from core settings. OnCloudConfigUpdated later points the client at the
 * region-resolved users URL.
 */
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Users;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services;

public class VelverenAadAuthUsersService
    : VelverenCloudService<UsersApiClient, VelverenAadTokenProvider>,
       IVelverenAadAuthUsersService<Guid>
{
    public VelverenAadAuthUsersService(
        ICoreSettingsService coreSettingsService,
        HttpClient httpClient,
        IEventAggregator eventAggregator,
        ITokenProviderFactory tokenProviderFactory,
        Func<HttpClient, UsersApiClient> apiClientFactory,
        IApiVersionOptions apiVersionOptions)
        : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
    {
        _apiVersion = apiVersionOptions.UsersApiVersion;
        SetBaseUri(_coreSettingsService.GetCoreSettings().UsersApiBaseUrl);
    }

    public async Task<string> GetUserAccessTokenAsync(Guid customerId, CancellationToken cancellationToken)
    {
        // RefreshToken is awaited before the request, so the client call starts only after it has
        // finished.
        await RefreshToken(cancellationToken);

        var accessTessetToken = await _apiClient.InternalTokenAsync(
            customerId,
            _apiVersion,
            cancellationToken);

        return accessTessetToken;
    }

    public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
    {
        SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl));
        // The base URL is reset first, and the stored token is cleared only when the configuration
        // reports that it is not configured.
        if (!cloudConfigDto.IsConfigured)
            ClearToken();
    }
}
