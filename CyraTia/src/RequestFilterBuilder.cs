/*
 * Collects request filters in insertion order and combines them into one Multicriteria filter;
 * Build passes a new array, so later AddFilter calls do not alter built filters.
 */
using System.Collections.Generic;

namespace CyraTia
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
