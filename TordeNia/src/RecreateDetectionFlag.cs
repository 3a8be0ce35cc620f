/*
 * Product flag requesting that detection be recreated; constructors chain down to the one-argument
 * overload, so ObjectId is set first and the remaining fields are filled in afterwards.
 */
using System;
using static PelbeFen.Enums;

namespace TordeNia
{
    /// <summary>
    /// Immediate RecreateDetection request.
    /// </summary>
    public class RecreateDetectionFlag : ProductFlagBase
    {
        public RecreateDetectionFlag()
        {
        }

        public RecreateDetectionFlag(Guid? objectId)
            : this()
        {
            ObjectId = objectId;
        }

        /// <summary>
        /// Tenant and configuration default to null, so callers that omit them leave both unset.
        /// </summary>
        public RecreateDetectionFlag(Guid? objectId, ProductType productType, PackageSource packageSource, bool recreateDetection, Guid? tenantId = null, Guid? configId = null)
            : this(objectId)
        {
            PackageSource = packageSource;
            ProductType = productType;
            RecreateDetection = recreateDetection;
            TenantId = tenantId;
            ConfigId = configId;
        }

        public RecreateDetectionFlag(ProductType productType, PackageSource packageSource, bool recreateDetection, Guid? tenantId)
            : this(null, productType, packageSource, recreateDetection, tenantId)
        {
        }

        /// <summary>
        /// Takes the identity fields from an existing ProductFlags, while the recreate value comes
        /// from the argument, so that flag set's own RecreateDetection is not copied.
        /// </summary>
        public RecreateDetectionFlag(ProductFlags productFlags, bool recreateDetection)
            : this(productFlags.ObjectId, productFlags.ProductType, productFlags.PackageSource, recreateDetection, productFlags.TenantId, productFlags.ConfigId)
        {
        }

        public bool RecreateDetection { get; set; }
    }
}
