using System;
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace AlroRex.Events
{
    /// <summary>
    /// Lists the products that were marked expired, with an optional detecting source.
    /// </summary>
    public class ExpiredProductsMarkedEvent
    {
        public HashSet<Guid> ExpiredProductIds { get; set; }
        /// <summary>
        /// The service that detected the expired products.
        /// When null, both Intune and ConfigMgr warnings are shown.
        /// </summary>
        public PackageSource? Source { get; set; }

        /// <summary>
        /// Source is left null here, which means warnings for both services are shown.
        /// </summary>
        public ExpiredProductsMarkedEvent()
        {
            ExpiredProductIds = new HashSet<Guid>();
        }

        public ExpiredProductsMarkedEvent(HashSet<Guid> expiredProductIds)
        {
            // A null set becomes an empty one, and Source stays null.
            ExpiredProductIds = expiredProductIds ?? new HashSet<Guid>();
        }

        public ExpiredProductsMarkedEvent(HashSet<Guid> expiredProductIds, PackageSource source)
        {
            ExpiredProductIds = expiredProductIds ?? new HashSet<Guid>();
            Source = source;
        }
    }
}
