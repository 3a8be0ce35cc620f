using AlroRex.Services.Interfaces;
using AlroRex.Utilities;
using Microsoft.UpdateServices.Administration;
using System;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Fetches the software distribution package of a custom or WinGet product from the cloud catalog
    /// and parses it. The catalog hands the package XML as Base64 of UTF-8 bytes; no XML gives null.
    /// </summary>
    public class CustomCatalogService
    {
        private readonly IVelverenCloudCatalogService _cloudCatalogService;

        public CustomCatalogService(IVelverenCloudCatalogService cloudCatalogService)
        {
            _cloudCatalogService = cloudCatalogService;
        }

        public async Task<SoftwareDistributionPackage> GetSdp(string productId, CancellationToken cancellationToken)
        {
            var sdp = await _cloudCatalogService.GetSdpByIdAsync(productId, cancellationToken).ConfigureAwait(false);
            return Parse(sdp?.SdpXml);
        }

        public async Task<SoftwareDistributionPackage> GetWinGetSdp(Guid catalogProductId, Guid categoryId, CancellationToken cancellationToken)
        {
            var sdp = await _cloudCatalogService.GetWinGetLatestSdpByCategoryIdAsync(catalogProductId.ToString(), categoryId.ToString(), cancellationToken).ConfigureAwait(false);
            return Parse(sdp?.SdpXml);
        }

        private static SoftwareDistributionPackage Parse(string sdpXml) =>
            string.IsNullOrWhiteSpace(sdpXml) ? null : SoftwareDistributionHandler.ParseXml(Encoding.UTF8.GetString(Convert.FromBase64String(sdpXml)));
    }
}
