/*
 * Holds install counts for one app, split by device and by user across the installed, failed, not
 * applicable, not installed and pending states.
 */
using Newtonsoft.Json;
using System;

namespace CyraTia
{
	public class MobileAppInstallSummary
	{
		public MobileAppInstallSummary()
		{
		}

		[JsonProperty(PropertyName = "@odata.type")]
		public string odatatype { get; set; } = "#microsoft.graph.mobileAppInstallSummary";

		/// <summary>
		/// Each new instance gets a fresh random GUID, and deserializing JSON that has an "id" key
		/// replaces it.
		/// </summary>
		public string id { get; set; } = System.Guid.NewGuid().ToString();

		public int installedDeviceCount { get; set; }
		public int failedDeviceCount { get; set; }
		public int notApplicableDeviceCount { get; set; }
		public int notInstalledDeviceCount { get; set; }
		public int pendingInstallDeviceCount { get; set; }
		public int installedUserCount { get; set; }
		public int failedUserCount { get; set; }
		public int notApplicableUserCount { get; set; }
		public int notInstalledUserCount { get; set; }
		public int pendingInstallUserCount { get; set; }

		public override string ToString()
		{
			return $"Installed Device Count: {this.installedDeviceCount}, Not Applicable Device Count: {this.notApplicableDeviceCount}";
		}
	}
}
