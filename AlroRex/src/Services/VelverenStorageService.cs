/*
 * Storage API service that fetches update install information and icon files, and turns a
 * downloaded icon into a Bitmap. Each call refreshes the Authorization header first and passes the
 * storage API version from the options. The base URL starts from core settings and follows the
 * region's storage URL on config updates. The token is cleared when the configuration is not set
 * up.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Drawing;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using static AlroRex.Cloud.Api.Geo.GeoApiClientExtension;

using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Storage;

namespace AlroRex.Services
{
    public class VelverenStorageService : VelverenCloudService<StorageApiClient, VelverenPublisherTokenProvider>, IVelverenStorageService
    {
        private readonly VelverenLogger _logger;

        public VelverenStorageService(ICoreSettingsService coreSettingsService,
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            Func<HttpClient, StorageApiClient> apiClientFactory,
            IApiVersionOptions apiVersionOptions, 
            ILoggerFactory loggerFactory = null) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            _logger = loggerFactory?.CreateInstance(nameof(VelverenStorageService));
            _apiVersion = apiVersionOptions.StorageApiVersion;
            SetBaseUri(_coreSettingsService.GetCoreSettings().StorageApiBaseUrl);
        }
        public async Task<InstallUpdateInfo> GetInstallUpdateInfoForRevisionAsync(Guid updateId, int revisionId, CancellationToken cancellationToken)
        {
            // These awaits have no ConfigureAwait(false), unlike the other services, so
            // continuations resume on the captured context when there is one.
            await RefreshToken(cancellationToken);

            return await _apiClient.GetInstallUpdateInfoForRevisionAsync(updateId, revisionId, _apiVersion, cancellationToken);
        }
        /// <summary>
        /// The FileResponse is returned undisposed, so the caller owns it and its stream and must
        /// dispose them.
        /// </summary>
        public async Task<FileResponse> GetIconAsync(string fileName, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            return await _apiClient.GetIconAsync(fileName, _apiVersion, cancellationToken);
        }

        public async Task<Bitmap> DownloadCustomAppIcon(string iconName, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);
            _logger?.LogInformation("Downloading custom app icon: " + iconName);
            // The using disposes the response after the copy; the returned Bitmap depends only on
            // the memory stream, not on the response.
            using (var iconFileResponse = await _apiClient.GetIconAsync(iconName, _apiVersion, cancellationToken))
            {
                // An unreadable stream skips decoding and falls through to the null return.
                if (iconFileResponse.Stream.CanRead)
                {
                    // The icon is copied to memory and rewound to position 0 so Bitmap reads from
                    // the start, whatever the network stream supports. Data that is not a valid
                    // image makes the Bitmap constructor throw.
                    // The memory stream stays open for the Bitmap's lifetime, as GDI+ requires.
                    var memoryStream = new MemoryStream();
                    await iconFileResponse.Stream.CopyToAsync(memoryStream);
                    memoryStream.Position = 0;
                    return new Bitmap(memoryStream);
                }
            }
            // Reached only when the stream cannot be read; a readable stream either yields a
            // Bitmap or throws.
            return null;
        }

        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            // A missing storage URL for the region passes null, which SetBaseUri ignores, so the
            // previous address stays while the configured check still runs.
            SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiServiceUrl.storageStoreBaseUrl));
            if (cloudConfigDto.IsConfigured == false)
            {
                ClearToken();
            }
        }
    }
}
