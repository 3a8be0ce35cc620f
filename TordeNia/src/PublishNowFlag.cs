/*
 * Product flag carrying a publish-now request; the shorter constructors chain to the fullest
 * overload, which sets the identity fields and the request value.
 */
using System;
using static PelbeFen.Enums;

namespace TordeNia
{
    public class PublishNowFlag : ProductFlagBase
    {
        public PublishNowFlag()
        {
        }

        public PublishNowFlag(Guid? objectId, ProductType productType, PackageSource packageSource, bool publishNow, Guid? tenantId, Guid? configId = null)
            : this()
        {
            PublishNow = publishNow;
            PackageSource = packageSource;
            ObjectId = objectId;
            ProductType = productType;
            TenantId = tenantId;
            ConfigId = configId;
        }

        /// <summary>
        /// Overload for requests not tied to one object: ObjectId and ConfigId stay null.
        /// </summary>
        public PublishNowFlag(ProductType productType, PackageSource packageSource, bool publishNow, Guid? tenantId)
            : this(null, productType, packageSource, publishNow, tenantId)
        {
        }

        /// <summary>
        /// Copies object, type, source, tenant and configuration from an existing ProductFlags, but
        /// the publish value comes from the argument, not from that flag set.
        /// </summary>
        public PublishNowFlag(ProductFlags productFlags, bool publishNow)
            : this(productFlags.ObjectId, productFlags.ProductType, productFlags.PackageSource, publishNow, productFlags.TenantId, productFlags.ConfigId)
        {
        }

        public bool PublishNow { get; set; }
    }
}
