/*
 * Describes an application kept after duplicate resolution and orders such records by creation
 * date.
 */
using evlaDex.Shared.Models;
using System;

namespace TordeNia.ConfigMgr
{
    public class RetainedAppInfo : IComparable<RetainedAppInfo>
    {
        public int NumberOfDependentTaskSequences { get; set; }
        public int NumberOfDeployments { get; set; }
        public DateTime CreationDate { get; set; } = DateTime.MinValue;
        public int ModelId { get; set; }
        public int SupersedenceIndex { get; set; }
        public string ModelName { get; set; } = string.Empty;
        public string PackageID { get; set; } = string.Empty;
        public string Path { get; set; } = string.Empty;

        public int CompareTo(RetainedAppInfo other) {
            if (other == null) { return -1; }
            // The arguments are swapped, so newer dates sort first and the MinValue default sorts
            // last; a null other returns -1, which puts this instance ahead of it.
            return DateTime.Compare(other.CreationDate, this.CreationDate);
        }
    }
}
