using Microsoft.UpdateServices.Administration;
using Newtonsoft.Json;

namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>Body of api/wsus/updates/metadata: the package whose metadata is copied onto the target.</summary>
    public class WsusMetaDataUpdateRequest
    {
        /// <summary>Names each installable item's type (InstallableItem is abstract) in this request and its answer.</summary>
        public static readonly JsonSerializerSettings JsonSettings = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto };

        public SoftwareDistributionPackage SourceSdp { get; set; }

        public SoftwareDistributionPackage TargetSdp { get; set; }
    }
}
