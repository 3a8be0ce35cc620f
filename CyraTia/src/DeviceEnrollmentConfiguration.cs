/*
 * Holds one enrollment configuration as read from or sent to Graph, plus a page of them. Strings
 * start empty and lists start as empty List instances, so a fresh object serializes with "" and []
 * rather than null for those. The single class carries fields for more than one configuration
 * kind, and "@odata.type" tells which kind a given object is.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace CyraTia
{
	/// <summary>
	/// https://docs.microsoft.com/en-us/graph/api/resources/deviceenrollmentconfiguration?view=graph-rest-beta
	/// https://docs.microsoft.com/en-us/graph/api/resources/enrollmentnotificationsconfiguration?view=graph-rest-beta
	/// </summary>
	public class DeviceEnrollmentConfiguration
	{
		public bool allowDeviceResetOnInstallFailure { get; set; }
		public bool allowDeviceUseOnInstallFailure { get; set; }
		public bool allowLogCollectionOnInstallFailure { get; set; }
		public string customErrorMessage { get; set; } = string.Empty;
		public string description { get; set; } = string.Empty;
		public string displayName { get; set; } = string.Empty;
		public string id { get; set; } = string.Empty;
		public bool blockDeviceSetupRetryByUser { get; set; }
		public DateTime createdDateTime { get; set; }
		public bool disableUserStatusTrackingAfterFirstUser { get; set; }
		/// <summary>
		/// Counted in minutes, and 0 until set or read from JSON.
		/// </summary>
		public int installProgressTimeoutInMinutes { get; set; }
		public DateTime lastModifiedDateTime { get; set; }
		public int priority { get; set; }
		public bool showInstallationProgress { get; set; }
		public ICollection<string> selectedMobileAppIds { get; set; } = new List<string>();

		/// <summary>
		/// Type of Policy being deployed
		/// </summary>
		[JsonProperty(PropertyName = "@odata.type")]
		public string odatatype { get; set; } = string.Empty;

		/// <summary>
		/// List of Scope Tag IDs for Mobile App.
		/// </summary>
		public ICollection<string> roleScopeTagIds { get; set; } = new List<string>();

		public bool trackInstallProgressForAutopilotOnly { get; set; }

		public int version { get; set; }
	}

	public class DeviceEnrollmentConfigurationCollection
	{
		[JsonProperty("@odata.context")]
		public string Context { get; set; } = "https://graph.microsoft.com/beta/$metadata#deviceEnrollmentConfigurations";

		[JsonProperty("value")]
		public List<DeviceEnrollmentConfiguration> Items { get; set; } = new List<DeviceEnrollmentConfiguration>();

		[JsonProperty("@odata.nextLink")]
		public string NextLink { get; set; } = string.Empty;
	}
}
