/*
 * Models a managed device with its name, maker, model and detected apps, plus a page of devices;
 * the constructor fills in the type tag.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace CyraTia
{
	public class ManagedDevice : AzureDirectoryObject
	{
		public ManagedDevice()
		{
			this.odatatype = "#deviceManagement/managedDevice";
		}

		public string odatacontext { get; set; }

		[JsonProperty(PropertyName = "@odata.type")]
		public string odatatype { get; set; }

		public string deviceName { get; set; }

		public string manufacturer { get; set; }

		public string model { get; set; }

		[JsonProperty(PropertyName = "detectedApps")]
		public List<DetectedApp> detectedApps { get; set; }

		public override string ToString()
		{
			return "Device:" + this.deviceName;
		}
	}

	public class ManagedDeviceCollection
	{
		public ManagedDeviceCollection()
		{
			Items = new List<ManagedDevice>();
		}

		[JsonProperty("@odata.context")]
		public string Context { get; set; } = "https://graph.microsoft.com/beta/$metadata#managedDevice";

		[JsonProperty("value")]
		public List<ManagedDevice> Items { get; set; }

		[JsonProperty("@odata.nextLink")]
		public string NextLink { get; set; }
	}
}
