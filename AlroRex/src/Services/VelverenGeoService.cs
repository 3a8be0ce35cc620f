/*
 * Geo API service that lists regions and per-region user access through a GeoApiClient. Each
 * public call first sets the Authorization header through RefreshToken, then calls the client with
 * the Geo API version from the options. The base URL comes from core settings at construction. A
 * config update changes no URL here; it only clears the token when the configuration is marked as
 * not configured.
 */
using System.Net.Http;
using System.Threading;
using velveren.Logger.Extensions;
using System.Linq;
using System.Collections.Generic;
using System;

using AlroRex.Services.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using System.Threading.Tasks;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Providers;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Services.Configuration;
using velveren.Logger;

namespace AlroRex.Services
{
    public class VelverenGeoService : VelverenCloudService<GeoApiClient, VelverenAadTokenProvider>, IVelverenGeoService
    {
        private readonly VelverenLogger _logger;

        public VelverenGeoService(ICoreSettingsService coreSettingsService,
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            Func<HttpClient, GeoApiClient> apiClientFactory,
            IApiVersionOptions apiVersionOptions, 
            ILoggerFactory loggerFactory = null) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            
            // The logger is optional; without a factory it stays null and the ?. calls skip
            // logging.
            _logger = loggerFactory?.CreateInstance(nameof(VelverenGeoService));
            _apiVersion = apiVersionOptions.GeoApiVersion;
            // The override of OnCloudConfigUpdated below never calls SetBaseUri, so this address
            // stays in use after config updates.
            SetBaseUri(_coreSettingsService.GetCoreSettings().GeoApiBaseUrl);
        }

        public async Task<ICollection<UserWithAccessPerRegionModel>> CheckUserWithAccessPerRegionAsync(CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken).ConfigureAwait(false);
            return await _apiClient.CheckUserWithAccessPerRegionAsync(_apiVersion, cancellationToken).ConfigureAwait(false);
        }
        public async Task<ICollection<Region>> GetAvailableRegionsAsync(CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken).ConfigureAwait(false);
            _logger?.LogDebug("Getting all regions for the currently authenticated user");
            var regions = await _apiClient.GetRegionsAsync(_apiVersion, cancellationToken).ConfigureAwait(false);
            //get only regions marked as available.
            var availableRegions = regions.Where(r => r.IsAvailable).ToList();
            // Only regions with IsAvailable set are returned. For example, three regions of which
            // one is available give a one-element list, and none available gives an empty
            // collection.
            if (availableRegions.Any())
            {
                return availableRegions;
            }
            return [];//empty list
        }

        public async Task<ICollection<Region>> GetRegionsAsync(CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken).ConfigureAwait(false);
            // Unlike GetAvailableRegionsAsync, this returns every region the API sends, without
            // filtering.
            return await _apiClient.GetRegionsAsync(_apiVersion, cancellationToken).ConfigureAwait(false);
        }

        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            // Only an unconfigured state clears the token; any other update leaves both the token
            // and the base URL as they are.
            if(cloudConfigDto.IsConfigured == false)
            {
                ClearToken();
            }
        }
    }
}
