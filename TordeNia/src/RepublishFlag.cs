/*
 * Holds three republish options (republish product, recreate assignments, supersede original
 * update) on top of the shared flag identity of object, product type, package source, tenant and
 * configuration. Every constructor except the parameterless one ends in the identity-only
 * constructor: the productFlags and productType-only overloads both pass through the
 * eight-argument overload. ProductFlags exposes RepublishProduct by reading it from an attached
 * RepublishFlag.
 */
using System;
using static PelbeFen.Enums;

namespace TordeNia
{
    public class RepublishFlag : ProductFlagBase
    {
        /// <summary>
        /// Leaves every identity id null and all three booleans false.
        /// </summary>
        public RepublishFlag()
        {
        }

        /// <summary>
        /// Sets identity only, so all three booleans stay false.
        /// </summary>
        public RepublishFlag(Guid? objectId, ProductType productType, PackageSource packageSource, Guid? tenantId, Guid? configId = null)
            : this()
        {
            PackageSource = packageSource;
            ObjectId = objectId;
            ProductType = productType;
            TenantId = tenantId;
            ConfigId = configId;
        }

        /// <summary>
        /// Chains to the shorter constructor, then assigns the same fields again. ConfigId is set
        /// only by that chained call.
        /// </summary>
        public RepublishFlag(Guid? objectId, ProductType productType, PackageSource packageSource, bool republishProduct, bool recreateAssignments, bool supersedesOriginalUpdate, Guid? tenantId, Guid? configId = null)
            : this(objectId, productType, packageSource, tenantId, configId)
        {
            PackageSource = packageSource;
            ObjectId = objectId;
            ProductType = productType;
            // These three booleans are the only values this body adds beyond what the chained call
            // already set.
            RecreateAssignments = recreateAssignments;
            RepublishProduct = republishProduct;
            SupersedesOriginalUpdate = supersedesOriginalUpdate;
            TenantId = tenantId;
        }

        /// <summary>
        /// ObjectId and ConfigId stay null.
        /// </summary>
        public RepublishFlag(ProductType productType, PackageSource packageSource, bool republishProduct, bool recreateAssignments, bool supersedesOriginalUpdate, Guid? tenantId)
            : this(null, productType, packageSource, republishProduct, recreateAssignments, supersedesOriginalUpdate, tenantId)
        {
        }

        /// <summary>
        /// Copies the identity of productFlags, including ConfigId. productFlags must not be null.
        /// </summary>
        public RepublishFlag(ProductFlags productFlags, bool republishProduct, bool recreateAssignments, bool supersedesOriginalUpdate)
            : this(productFlags.ObjectId, productFlags.ProductType, productFlags.PackageSource, republishProduct, recreateAssignments, supersedesOriginalUpdate, productFlags.TenantId, productFlags.ConfigId)
        {
        }

        /// <summary>
        /// ProductFlags.RepublishProduct returns this value from its RepublishFlag property.
        /// </summary>
        public bool RepublishProduct { get; set; }
        public bool RecreateAssignments { get; set; }
        public bool SupersedesOriginalUpdate { get; set; }
    }
}
