/*
 * Carries cloud configuration update values and reports whether the required ones are set.
 */
using System;
using System.Collections.Generic;

namespace AlroRex.ConfigApi.DTOs
{
    public class UpdateCloudConfigDto
    {
        public Guid? CustomerId { get; set; }

        public string PublicKey1 { get; set; }

        public string PublicKey2 { get; set; }

        public string ConnectionName { get; set; }

        public IDictionary<string, string> RegionUrl { get; set; } = new Dictionary<string, string>();

        /// <summary>
        /// True only with a CustomerId and two non-blank public keys; ConnectionName and RegionUrl
        /// play no part.
        /// </summary>
        public bool IsConfigured
            => CustomerId.HasValue
               && !string.IsNullOrWhiteSpace(PublicKey1)
               && !string.IsNullOrWhiteSpace(PublicKey2);
    }
}
