/*
 * A row of app inventory that extends DetectedApp. Its key, name and version properties read and
 * write the inherited id, displayName and version members, so both names share one value.
 */
using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class AppInventoryRowDataItem : DetectedApp
    {
        public string ApplicationKey { get => id; set => id = value; }
        public string ApplicationName { get => displayName; set => displayName = value; }
        public string ApplicationPublisher { get; set; }
        public string ApplicationShortVersion { get; set; }
        public string ApplicationVersion { get => version; set => version = value; }
        public string DeviceId { get; set; }
        public string OSDescription { get; set; }
        public string OSVersion { get; set; }
        public string UserId { get; set; }
        public string EmailAddress { get; set; }
        public string UserName { get; set; }

        public override string ToString()
        {
            // Prints the inherited deviceCount before the name, e.g. "AppInventoryRowDataItem: 3 *
            // Editor (2.1)".
            return $"{"AppInventoryRowDataItem"}: {deviceCount} * {ApplicationName} ({ApplicationVersion})";
        }
    }
}
