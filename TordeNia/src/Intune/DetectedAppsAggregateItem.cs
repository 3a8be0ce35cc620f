using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class DetectedAppsAggregateItem : DetectedApp
    {
        /// <summary>
        /// These properties map onto the base DetectedApp fields, so both names read and write the
        /// same storage.
        /// </summary>
        public string ApplicationKey { get => id; set => id = value; }
        public string ApplicationName { get => displayName; set => displayName = value; }
        public string ApplicationVersion { get => version; set => version = value; }
        public string Platform { get => platform; set => platform = value; }
        /// <summary>
        /// Starts as an empty string, never null, unless a caller sets it to null.
        /// </summary>
        public string ShortVersion { get; set; } = string.Empty;
        public int BundleSize { get; set; }

        public override string ToString()
        {
            return $"{"DetectedAppsAggregateItem"}: {deviceCount} * {ApplicationName} ({ApplicationVersion})";
        }
    }
}
