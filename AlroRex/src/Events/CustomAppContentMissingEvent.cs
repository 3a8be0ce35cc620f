/*
 * Carries a set of product ids; both constructors leave the set non-null, substituting an empty
 * set when none or null is given.
 */
using System;
using System.Collections.Generic;

namespace AlroRex.Events
{
    public class CustomAppContentMissingEvent
    {
        public HashSet<Guid> ProductIds { get; set; }

        public CustomAppContentMissingEvent()
        {
            ProductIds = new HashSet<Guid>();
        }

        public CustomAppContentMissingEvent(HashSet<Guid> productIds)
        {
            ProductIds = productIds ?? new HashSet<Guid>();
        }
    }
}
