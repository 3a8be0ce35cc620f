/*
 * A flat record of settable strings pairing application fields (key, name, publisher, versions)
 * with device, OS, platform and user fields. It holds no logic, so every value comes from whoever
 * fills it.
 */
using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class DeviceByAppInventoryItem
    {
        /// <summary>
        /// No property is validated or defaulted, so each one is null until set.
        /// </summary>
        public string ApplicationKey { get; set; }

        public string ApplicationName { get; set; }

        public string ApplicationPublisher { get; set; }

        public string ApplicationShortVersion { get; set; }

        public string ApplicationVersion { get; set; }

        public string DeviceId { get; set; }

        public string DeviceName { get; set; }

        public string OSDescription { get; set; }

        public string OSVersion { get; set; }

        public string Platform { get; set; }

        public string UserId { get; set; }

        public string EmailAddress { get; set; }

        public string UserName { get; set; }
    }
}
