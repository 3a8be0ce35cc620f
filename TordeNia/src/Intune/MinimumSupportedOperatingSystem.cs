/*
 * Models a minimum Windows version setting as one boolean flag per release, and compares two
 * instances by those flags alone. The constructor fills in the type tag that Json.NET writes as
 * @odata.type, so a new instance serializes with that tag without further setup.
 */
using Newtonsoft.Json;
using System;

namespace TordeNia.Intune
{
    public class MinimumSupportedOperatingSystem : IEquatable<MinimumSupportedOperatingSystem>
    {
        public MinimumSupportedOperatingSystem()
        {
            odatatype = "#microsoft.graph.windowsMinimumOperatingSystem";
        }

        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }
        public bool v10_0 { get; set; }
        public bool v10_1607 { get; set; }
        public bool v10_1703 { get; set; }
        public bool v10_1709 { get; set; }
        public bool v10_1803 { get; set; }
        public bool v10_1809 { get; set; }
        public bool v10_1903 { get; set; }
        public bool v10_1909 { get; set; }
        public bool v10_2004 { get; set; }
        public bool v10_21H1 { get; set; }
        public bool v10_2H20 { get; set; }
        public bool v8_0 { get; set; }
        public bool v8_1 { get; set; }

        public bool Equals(MinimumSupportedOperatingSystem other)
        {
            // A null argument is never equal.
            if (other == null)
                return false;

            // All thirteen version flags must match; odatatype is not compared, so two instances
            // with different type tags but the same flags are equal.
            return
                v10_0 == other.v10_0 &&
                v10_1607 == other.v10_1607 &&
                v10_1703 == other.v10_1703 &&
                v10_1709 == other.v10_1709 &&
                v10_1803 == other.v10_1803 &&
                v10_1809 == other.v10_1809 &&
                v10_1903 == other.v10_1903 &&
                v10_1909 == other.v10_1909 &&
                v10_2004 == other.v10_2004 &&
                v10_21H1 == other.v10_21H1 &&
                v10_2H20 == other.v10_2H20 &&
                v8_0 == other.v8_0 &&
                v8_1 == other.v8_1;
        }
    }
}
