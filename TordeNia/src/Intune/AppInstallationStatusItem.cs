using System;
using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    /// <summary>
    /// A simplified Win32 App Status object.
    /// </summary>
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class AppInstallationStatusItem
    {
        /// <summary>
        /// The Intune Application Package ID
        /// </summary>
        public string ApplicationId { get; set; }
        /// <summary>
        /// Display name of the application.
        /// </summary>
        public string DisplayName { get; set; }
        /// <summary>
        /// Publisher Name of the application.
        /// </summary>
        public string Publisher { get; set; }
        /// <summary>
        /// Platform of the application; e.g.: Win32
        /// </summary>
        public string Platform { get; set; }
        /// <summary>
        /// Current version of the application.
        /// </summary>
        public string AppVersion { get; set; }
        /// <summary>
        /// Count of devices that have successfully installed this app.
        /// </summary>
        public int InstalledDeviceCount { get; set; }
        /// <summary>
        /// Count of users with devices that have successfully installed this app.
        /// </summary>
        public int InstalledUserCount { get; set; }
        /// <summary>
        /// Count of devices with a value of 'Failed' or 'Error' - counted failures.
        /// </summary>
        public int FailedDeviceCount { get; set; }
        /// <summary>
        /// Count of users with devices with a value of 'Failed' or 'Error' - counted failures.
        /// </summary>
        public int FailedUserCount { get; set; }
        /// <summary>
        /// Count of devices that needed to be installed, but the installation had not concluded yet.
        /// </summary>
        public int PendingInstallDeviceCount { get; set; }
        /// <summary>
        /// Count of users with devices that needed to be installed, but the installation had not concluded yet.
        /// </summary>
        public int PendingInstallUserCount { get; set; }
        /// <summary>
        /// Count of devices where application was not applicable.
        /// </summary>
        public int NotApplicableDeviceCount { get; set; }
        /// <summary>
        /// Count of user with devides where application was not applicable.
        /// </summary>
        public int NotApplicableUserCount { get; set; }
        /// <summary>
        /// Count of devices where application is known to not be installed, but not yet
        /// known if we should be installing it.
        /// </summary>
        public int NotInstalledDeviceCount { get; set; }
        /// <summary>
        /// Count of users with devices where application is know to not be installed, but not yet
        /// known if we should be installing it.
        /// </summary>
        public int NotInstalledUserCount { get; set; }
        /// <summary>
        /// Failed devices where devices based on total targeted.
        /// </summary>
        public string FailedDevicePercentage { get; set; }
        /// <summary>
        /// The matching application in the patch catalog. Will be "None" if no match is found.
        /// </summary>
        public string AppPlatform { get; set; }

        /// <summary>
        /// Description of the application.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// Time the application was created in Intune.
        /// </summary>
        public DateTime CreatedDateTime { get; set; }
        /// <summary>
        /// Time the application was last modified in Intune.
        /// </summary>
        public DateTime LastModifiedDateTime { get; set; }
        /// <summary>
        /// Publisher provided App Notes.
        /// </summary>
        public string Notes { get; set; }
        /// <summary>
        /// Indicates whether the app is assigned to any groups.
        /// </summary>
        public bool IsAssigned { get; set; }
    }
}
