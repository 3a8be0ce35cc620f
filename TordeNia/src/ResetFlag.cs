/*
 * Product flag requesting a reset; there is no parameterless constructor, so product type and
 * package source are always set, and the other overloads add the object, tenant and configuration
 * on top.
 */
using System;
using static PelbeFen.Enums;

namespace TordeNia
{
    public class ResetFlag : ProductFlagBase
    {
        public ResetFlag(ProductType productType, PackageSource packageSource)
        {
            ProductType = productType;
            PackageSource = packageSource;
        }

        public ResetFlag(Guid? objectId, ProductType productType, PackageSource packageSource)
            : this(productType, packageSource)
        {
            ObjectId = objectId;
        }

        public ResetFlag(ProductType productType, PackageSource packageSource, Guid? tenantId)
            : this(productType, packageSource)
        {
            TenantId = tenantId;
        }

        /// <summary>
        /// Chains through the tenant overload, so type, source and tenant are set before the object
        /// and the configuration.
        /// </summary>
        public ResetFlag(Guid? objectId, ProductType productType, PackageSource packageSource, Guid? tenantId, Guid? configId = null)
            : this(productType, packageSource, tenantId)
        {
            ObjectId = objectId;
            ConfigId = configId;
        }
    }
}
