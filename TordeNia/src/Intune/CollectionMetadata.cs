using System.Diagnostics.CodeAnalysis;
using System;

namespace TordeNia.Intune
{
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class CollectionMetadata
    {
        /// <summary>
        /// Collection these metadata describe.
        /// </summary>
        public string CollectionName { get; set; }

        /// <summary>
        /// Expected to hold a UTC time, as the name says; nothing here enforces it.
        /// </summary>
        public DateTime LastUpdatedUtc { get; set; }
    }
}
