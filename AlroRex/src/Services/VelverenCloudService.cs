/*
 * Base classes for services that call a cloud API through a typed client built over a shared
 * HttpClient. They come in two forms: one whose token provider takes no argument, and one whose
 * token calls carry a TParam value. The constructor resolves the token provider from a factory,
 * builds the client over the given HttpClient and subscribes to cloud-config update events.
 * Callers run RefreshToken before a request so that the HttpClient's default Authorization header
 * holds the provider's current value, and ClearToken removes it again. Derived services override
 * OnCloudConfigUpdated to repoint the client's base URL or drop the token when the configuration
 * changes.
 */
using velveren.Logger.Extensions;
using velveren.Logger;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using static AlroRex.Cloud.Api.Geo.GeoApiClientExtension;

namespace AlroRex.Services
{
    public abstract class VelverenCloudService<TClient, TTokenProvider> : IVelverenCloudService<TClient, TTokenProvider> where TClient : class, IApiClient
                                                                                                                 where TTokenProvider : IVelverenTokenProvider
    {
        protected readonly IApiVersionOptions _apiVersionOptions;
        /// <summary>
        /// API version that derived services pass to client calls; it starts at "1.0", and derived
        /// constructors replace it from the version options.
        /// </summary>
        protected string _apiVersion = "1.0";
        protected readonly TClient _apiClient;
        protected readonly IEventAggregator _eventAggregator;
        protected readonly TTokenProvider _tokenProvider;
        protected readonly HttpClient _httpClient;
        protected readonly ICoreSettingsService _coreSettingsService;

        protected VelverenCloudService(HttpClient httpClient, IEventAggregator eventAggregator, ICoreSettingsService coreSettingsService, ITokenProviderFactory tokenProviderFactory, Func<HttpClient, TClient> apiClientFactory, IApiVersionOptions apiVersionOptions)
        {
            _coreSettingsService = coreSettingsService;
            _eventAggregator = eventAggregator;
            // The factory's result is cast to the generic type, so an object of another type makes
            // the constructor throw InvalidCastException.
            _tokenProvider = (TTokenProvider)tokenProviderFactory.ResolveTokenProvider(typeof(TTokenProvider));
            _httpClient = httpClient;
            // The client shares the HttpClient whose default headers RefreshToken and ClearToken
            // change, so those methods decide what its requests carry.
            _apiClient = apiClientFactory(_httpClient);  // Creates a typed API client
            _apiVersionOptions = apiVersionOptions;

            // The handler calls the virtual OnCloudConfigUpdated, so a derived override, not the
            // base body, decides how each CloudConfigUpdatedEvent is handled.
            _eventAggregator.Subscribe<CloudConfigUpdatedEvent>((urlUpdate) => OnCloudConfigUpdated(urlUpdate.CloudConfig));
        }

        public void ClearToken()
        {
            // Only a Bearer header is removed; a header of another scheme is left in place, while
            // the provider is told to clear its token in every case.
            if (_httpClient.DefaultRequestHeaders.Authorization?.Scheme == "Bearer")
            {
                _httpClient.DefaultRequestHeaders.Authorization = null;
            }
            _tokenProvider.ClearToken();
        }

        public async Task<bool> IsConnected(CancellationToken cancellationToken)
        {
            // Any exception from the provider, cancellation included, becomes false, and so does a
            // null, empty or whitespace-only token.
            try
            {
                var token = await _tokenProvider.GetTokenAsync(cancellationToken).ConfigureAwait(false);
                return !string.IsNullOrWhiteSpace(token);
            }
            catch
            {
                return false;
            }
        }

        public async Task RefreshToken(CancellationToken cancellationToken)
        {
            // This replaces the header on the shared HttpClient, so every later request through it
            // carries this value until the next refresh or ClearToken.
            _httpClient.DefaultRequestHeaders.Authorization = await _tokenProvider.GetTokenHeaderAsync(cancellationToken).ConfigureAwait(false);
        }

        public virtual void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            // Default handling ignores the DTO and resets the client to a fixed address; the
            // derived services shown here override it.
            SetBaseUri("https://portal.cloudvendor.example");
        }

        public void SetBaseUri(string baseUrl)
        {
            // A relative, malformed or null URL leaves BaseUrl unchanged. For example, null from
            // ResolveRegionUrl makes TryCreate return false, so the current address is kept.
            if (Uri.TryCreate(baseUrl, UriKind.Absolute, out var uri))
            {
                _apiClient.BaseUrl = baseUrl;
            }
        }

        internal string ResolveRegionUrl(CloudConfigDto cloudConfigDto, GeoApiServiceUrl baseUrlType)
        {
            // Gives null when the DTO is null or reports no URL for the requested service type;
            // otherwise it gives the region URL from the DTO.
            return cloudConfigDto is null || !cloudConfigDto.TryGetRegionUrl(baseUrlType, out var regionUsersBaseUrl) ? null : regionUsersBaseUrl;
        }
    }


    /// <summary>
    /// Same behaviour as the class above, except that the token provider needs a TParam value, so
    /// IsConnected and RefreshToken take one and pass it through.
    /// </summary>
    public abstract class VelverenCloudService<TClient, TTokenProvider, TParam> : IVelverenCloudService<TClient, TTokenProvider, TParam>
                                                                 where TClient : class, IApiClient
                                                                 where TTokenProvider : IVelverenTokenProvider<TParam>
    {
        protected readonly IApiVersionOptions _apiVersionOptions;
        protected string _apiVersion = "1.0";
        protected readonly TClient _apiClient;
        protected readonly IEventAggregator _eventAggregator;
        protected readonly TTokenProvider _tokenProvider;
        protected readonly HttpClient _httpClient;
        protected readonly ICoreSettingsService _coreSettingsService;

        protected VelverenCloudService(HttpClient httpClient, IEventAggregator eventAggregator, ICoreSettingsService coreSettingsService, ITokenProviderFactory<TParam> tokenProviderFactory, Func<HttpClient, TClient> apiClientFactory, IApiVersionOptions apiVersionOptions)
        {
            _eventAggregator = eventAggregator;
            _coreSettingsService = coreSettingsService;

            _tokenProvider = (TTokenProvider)tokenProviderFactory.ResolveTokenProvider(typeof(TTokenProvider));
            _httpClient = httpClient;
            _apiClient = apiClientFactory(_httpClient);  // Creates a typed API client
            _apiVersionOptions = apiVersionOptions;

            _eventAggregator.Subscribe<CloudConfigUpdatedEvent>((urlUpdate) => OnCloudConfigUpdated(urlUpdate.CloudConfig));
        }

        public void ClearToken()
        {
            if (_httpClient.DefaultRequestHeaders.Authorization?.Scheme == "Bearer")
            {
                _httpClient.DefaultRequestHeaders.Authorization = null;
            }
            _tokenProvider.ClearToken();
        }

        /// <summary>
        /// As in the parameterless form, both a provider exception and a blank token give false.
        /// </summary>
        public async Task<bool> IsConnected(CancellationToken cancellationToken, TParam param)
        {
            try
            {
                var token = await _tokenProvider.GetTokenAsync(cancellationToken, param).ConfigureAwait(false);
                return !string.IsNullOrWhiteSpace(token);
            }
            catch
            {
                return false;
            }
        }

        public async Task RefreshToken(CancellationToken cancellationToken, TParam param)
        {
            // The param value selects what the provider issues; the resulting header again
            // replaces the one on the shared HttpClient.
            _httpClient.DefaultRequestHeaders.Authorization = await _tokenProvider.GetTokenHeaderAsync(cancellationToken, param).ConfigureAwait(false);
        }

        public virtual void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            SetBaseUri("https://portal.cloudvendor.example");
        }

        public void SetBaseUri(string baseUrl)
        {
            if (Uri.TryCreate(baseUrl, UriKind.Absolute, out var uri))
            {
                _apiClient.BaseUrl = baseUrl;
            }
        }

        internal string ResolveRegionUrl(CloudConfigDto cloudConfigDto, GeoApiServiceUrl baseUrlType)
        {
            return cloudConfigDto is null || !cloudConfigDto.TryGetRegionUrl(baseUrlType, out var regionUsersBaseUrl) ? null : regionUsersBaseUrl;
        }
    }
}
