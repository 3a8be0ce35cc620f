/*
 * Full per-product flag set, adding name, pause, publish, republish and detection-recreation state
 * to the shared identity; each constructor chains to the shorter one and adds fields on top.
 */
using System;
using static PelbeFen.Enums;

namespace TordeNia
{
    public class ProductFlags : ProductFlagBase
    {
        public ProductFlags()
        {
        }

        public ProductFlags(Guid objectId)
            : this()
        {
            ObjectId = objectId;
        }

        public ProductFlags(Guid objectId, ProductType productType, PackageSource packageSource, Guid? tenantId, string name = "", Guid? configId = null)
            : this(objectId)
        {
            ProductType = productType;
            PackageSource = packageSource;
            TenantId = tenantId;
            ObjectName = name;
            ConfigId = configId;
        }

        public string ObjectName { get; set; }

        /// <summary>
        /// Pause and republish states are read through their flag objects and report false while
        /// those objects are null.
        /// </summary>
        public bool IsPaused => PauseFlag?.IsPaused ?? false;

        public bool PauseExpired => PauseFlag?.PauseExpired ?? false;

        public PauseFlag PauseFlag { get; set; }

        public bool PublishNow { get; set; }

        public bool RepublishProduct => RepublishFlag?.RepublishProduct ?? false;

        public RepublishFlag RepublishFlag { get; set; }

        public bool RecreateDetection { get; set; }
    }
}
