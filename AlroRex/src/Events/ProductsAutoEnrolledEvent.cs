using static PelbeFen.Enums;
using System;
using System.Collections.Generic;

namespace AlroRex.Events
{
    /// <summary>
    /// Published by the catalog ingest after it auto-enrolls
    /// products into the product table.
    /// The product manager subscribes to this to refresh its list and custom options.
    /// </summary>
    public class ProductsAutoEnrolledEvent
    {
        public ProductType ProductType { get; set; }
        public Guid? TenantId { get; set; }
        public List<Guid> ProductIds { get; set; }

        /// <summary>
        /// The parameterless constructor starts with an empty list, so subscribers can iterate
        /// without a null check.
        /// </summary>
        public ProductsAutoEnrolledEvent()
        {
            this.ProductIds = new List<Guid>();
        }

        public ProductsAutoEnrolledEvent(ProductType productType, List<Guid> productIds, Guid? tenantId = null)
        {
            this.ProductType = productType;
            // A null list is replaced with an empty one, and a null tenantId names no tenant.
            this.ProductIds = productIds ?? new List<Guid>();
            this.TenantId = tenantId;

        }
    }
}
