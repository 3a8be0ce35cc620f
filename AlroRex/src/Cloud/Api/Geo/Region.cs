using System;
using System.Collections.Generic;

namespace AlroRex.Cloud.Api.Geo
{
    /// <summary>A cloud region as the Geo API describes it.</summary>
    public class Region
    {
        public Guid Id { get; set; }

        public string Name { get; set; }

        public bool IsAvailable { get; set; }

        /// <summary>The region's service base URLs, keyed by <see cref="GeoApiClientExtension.GeoApiServiceUrl"/> name.</summary>
        public IDictionary<string, string> Urls { get; set; } = new Dictionary<string, string>();
    }
}
