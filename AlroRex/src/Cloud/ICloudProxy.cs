using AlroRex.Cloud.Api.AppCat;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Cloud.Api.Storage;
using AlroRex.Cloud.Api.Users;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using Region = AlroRex.Cloud.Api.Geo.Region;

namespace AlroRex.Cloud
{
    /// <summary>
    /// Calls to the vendor cloud used by the endpoint: connection lifecycle, regions, product
    /// catalogue and downloads.
    /// </summary>
    public interface ICloudProxy
    {
        Task<IDictionary<string, bool>> GetIntuneSyncProductSelections(Guid tenantId);

        Task<bool> UpdateProductSelections(Guid tenantId, IList<AddProductSelectionDto> productSelections);

        /// <summary>
        /// Create a new publisher connection with the cloud.
        /// </summary>
        /// <param name="displayName">The publisher display name.</param>
        /// <param name="connectionId">The publisher Id.</param>
        /// <param name="publisherVersion">The publisher version.</param>
        /// <param name="licenseId">The publisher license Id.</param>
        /// <param name="publisherPublicKey">The publisher public key.</param>
        /// <returns>The ConnectPublisherResponseModel returned by the cloud.</returns>
        Task<ConnectPublisherResponseModel> CreatePublisherConnectionAsync(string displayName, string connectionId, string publisherVersion, string licenseId, string publisherPublicKey);
        
        /// <summary>
        /// Deletes the publisher connection in the cloud.
        /// </summary>
        Task DeletePublisherConnectionAsync();

        /// <summary>
        /// Disconnect from the service.
        /// </summary>
        Task Disconnect();

        Task<ICollection<UserWithAccessPerRegionModel>> GetActiveUserAsync();

        Task<SupportedProducts> GetSupportedProductsAsync();

        Task<ICollection<Region>> GetAvailableRegionsAsync();

        Task<Sdp> GetSdpAsync(string productId);

        /// <summary>
        /// With no region id given, the choice of region is left to the implementation.
        /// </summary>
        Task SetBaseUrls(Guid? regionId = null);

        /// <summary>
        /// The controller awaits this before saving settings, so it must finish or throw before the
        /// save.
        /// </summary>
        Task SetBaseUrls(Region region);

        Task<bool> IsConnected();

        Task<PublisherConnection> GetPublisherConnectionAsync();

        Task<Bitmap> DownloadCustomAppIcon(string iconName);

        Task<InstallUpdateInfo> GetInstallFileInfoAsync(Guid productId);
    }
}
