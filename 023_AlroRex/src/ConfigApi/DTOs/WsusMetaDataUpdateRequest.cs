using Microsoft.UpdateServices.Administration;

namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>Body of api/wsus/updates/metadata: the package whose metadata is copied onto the target.</summary>
    public class WsusMetaDataUpdateRequest
    {
        public SoftwareDistributionPackage SourceSdp { get; set; }

        public SoftwareDistributionPackage TargetSdp { get; set; }
    }
}
