using System;
using static PelbeFen.Enums;

namespace AlroRex.Events
{
    public class FlagsUpdated
    {
        /// <summary>
        /// Identifies which product type's flags changed.
        /// </summary>
        public ProductType ProductType { get; set; }

        /// <summary>The tenant whose custom options were edited; the product table is multi-tenant,
        /// and the UI populates locked flags for just this tenant's rows.</summary>
        public Guid? TenantId { get; set; }
    }
}
