/*
 * Collects IRequestFilter instances in the order they are added and wraps them in a
 * RequestFilter.Multicriteria. AddFilter returns the builder for chaining, and each Build copies
 * the current list into a new array.
 */
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.Intune
{
    public class RequestFilterBuilder
    {
        private readonly List<IRequestFilter> _filters = new List<IRequestFilter>();

        public RequestFilterBuilder AddFilter(IRequestFilter filter)
        {
            _filters.Add(filter);
            return this;
        }

        public RequestFilter.Multicriteria Build()
        {
            return new RequestFilter.Multicriteria(_filters.ToArray());
        }
    }
}
