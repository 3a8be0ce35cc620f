/*
 * Exposes catalog API queries for products, updates and SDPs, including WinGet variants, through a
 * client authorized with the publisher token provider type. Every query method first awaits
 * RefreshToken and then calls the client with the catalog API version fixed in the constructor.
 * String identifiers are converted with Guid.Parse, which throws FormatException on malformed
 * input before any request is sent. The base URL starts from core settings and switches to the
 * region-resolved applications URL when cloud configuration changes.
 */
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Cloud.Api.Geo;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services;

public class VelverenCloudCatalogService
    : VelverenCloudService<CatalogApiClient, VelverenPublisherTokenProvider>,
      IVelverenCloudCatalogService
{
    public VelverenCloudCatalogService(ICoreSettingsService coreSettingsService,
                                   HttpClient httpClient,
                                   IEventAggregator eventAggregator,
                                   ITokenProviderFactory tokenProviderFactory,
                                   Func<HttpClient, CatalogApiClient> apiClientFactory,
                                   IApiVersionOptions apiVersionOptions)
        : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
    {
        _apiVersion = _apiVersionOptions.CatalogApiVersion;
        SetBaseUri(_coreSettingsService.GetCoreSettings().CatalogApiBaseUrl);
    }

    public async Task<ProductUpdate> GetLatestCompletedUpdateByProductIdAsync(string productId, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        // Passes null for the feed type argument, while GetLatestWinGetUpdateByProductIdAsync
        // calls the same client method with CatalogFeedType._5.
        var latestUpdate = await _apiClient.GetLatestCompletedUpdateByProductIdAsync(
            Guid.Parse(productId),
            null,
            _apiVersion,
            cancellationToken);

        return latestUpdate;
    }

    public async Task<Sdp> GetSdpByIdAsync(string productId, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        var sdp = await _apiClient.GetSdpByIdAsync(
            Guid.Parse(productId),
            _apiVersion,
            cancellationToken);

        return sdp;
    }

    public async Task<SupportedProducts> GetSupportedProductsAsync(bool? decrypt, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        // The nullable decrypt flag is forwarded unchanged, including a null value.
        var supportedProducts = await _apiClient.GetSupportedProductsAsync(
            decrypt,
            _apiVersion,
            cancellationToken);

        return supportedProducts;
    }

    public async Task<ExternalSupportedProductsDto> GetWinGetSupportedProductsAsync(bool? decrypt, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        var externalSupportedProductsResponse = await _apiClient.GetExternalSupportedProductsAsync(
            decrypt,
            _apiVersion,
            cancellationToken);

        return externalSupportedProductsResponse;
    }

    public async Task<ICollection<ExternalSdp>> GetWinGetSdpsByProductIdAsync(string productId, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        // The collection from the client is returned as is, without filtering or copying here.
        var externalSdps = await _apiClient.GetSdpsAsync(
            Guid.Parse(productId),
            _apiVersion,
            cancellationToken);

        return externalSdps;
    }

    public async Task<ExternalSdp> GetWinGetLatestSdpByCategoryIdAsync(string productId, string categoryId, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        // Both the product and the category identifier must parse as GUIDs, and either failure
        // throws before the request is made.
        var externalSdp = await _apiClient.GetSdpByCategoryIdAsync(
            Guid.Parse(productId),
            Guid.Parse(categoryId),
            _apiVersion,
            cancellationToken);

        return externalSdp;
    }

    public async Task<ExternalSdp> GetWinGetSdpByUpdateIdAsync(string productId, string updateId, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        // The product and update identifiers are parsed in argument order, so a malformed product
        // id throws before the update id is checked.
        var externalSdp = await _apiClient.GetSdpByUpdateIdAsync(
            Guid.Parse(productId),
            Guid.Parse(updateId),
            _apiVersion,
            cancellationToken);

        return externalSdp;
    }

    public async Task<ProductUpdate> GetLatestWinGetUpdateByProductIdAsync(string productId, CancellationToken cancellationToken)
    {
        await RefreshToken(cancellationToken);

        // Same client method as GetLatestCompletedUpdateByProductIdAsync, differing only in the
        // CatalogFeedType._5 argument.
        var latestUpdate = await _apiClient.GetLatestCompletedUpdateByProductIdAsync(
            Guid.Parse(productId), CatalogFeedType._5,
            _apiVersion,
            cancellationToken);

        return latestUpdate;
    }

    public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
    {
        // Unlike the users services, this resolves the applications base URL. The token is cleared
        // only when the configuration reports that it is not configured.
        SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiClientExtension.GeoApiServiceUrl.applicationsBaseUrl));
        if (!cloudConfigDto.IsConfigured)
            ClearToken();
    }
}
