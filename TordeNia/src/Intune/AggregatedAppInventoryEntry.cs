using LiteDB;

using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using TordeNia.ApplicationDiscovery;

namespace TordeNia.Intune
{
    /// <summary>
    /// Aggregated record that combines the information in <see cref="AppInventoryRow"/>
    /// and <see cref="DetectedApp"/>.
    /// </summary>
    [ExcludeFromCodeCoverage] // Dumb structure used to return data - no business rules.
    public class AggregatedAppInventoryEntry : IApplicationSummary
    {
        /// <inheritdoc />
        public string               ApplicationKey     { get; set; }
        /// <inheritdoc />
        public string               ApplicationName    { get; set; }
        /// <inheritdoc />
        public string               ApplicationVersion { get; set; }
        /// <inheritdoc />
        public string               VendorName         { get; set; }

        /// <inheritdoc />
        public int                  DeviceCount        { get; set; }
        /// <inheritdoc />
        public string               DiscoveryCrumb     { get; set; }
        /// <inheritdoc />
        public string               Platform           { get; set; }

        /// <summary>
        /// Devices is not stored with the entry in LiteDB, so a reloaded entry has an empty list
        /// until it is filled again.
        /// </summary>
        [BsonIgnore]
        public List<DeviceAppInstance> Devices            { get; set; } = new List<DeviceAppInstance>();
            
        /// <summary>
        /// DeviceCount is shown as stored; it is not recomputed from Devices.
        /// </summary>
        public override string ToString()
        {
            return $"{ApplicationName} ({ApplicationVersion}) - {DeviceCount} device(s)";
        }
    }
}
