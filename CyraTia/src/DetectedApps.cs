/*
 * Models one app reported as found on devices, and a page of such apps as Graph returns them, with
 * Newtonsoft mapping the OData keys onto properties. The constructor sets the type tag, so a new
 * instance serializes with it.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace CyraTia
{
	public class DetectedApp
	{
		public DetectedApp()
		{
			odatatype = "#microsoft.graph.detectedApp";
		}

		[JsonProperty(PropertyName = "@odata.type")]
		public string odatatype { get; set; }

		public string id { get; set; }
		public string deviceName { get; set; }
		public int deviceCount { get; set; }
		public string displayName { get; set; }
		public string version { get; set; }

		public override string ToString()
		{
			return "DetectedApp:" + this.displayName;
		}
	}

	public class DetectedAppCollection
	{
		public DetectedAppCollection()
		{
			this.Items = new List<DetectedApp>();
		}

		[JsonProperty("@odata.context")]
		public string Context { get; set; } = "https://graph.microsoft.com/beta/$metadata#detectedApps";

		[JsonProperty("value")]
		public List<DetectedApp> Items { get; set; }

		[JsonProperty("@odata.nextLink")]
		public string NextLink { get; set; }
	}
}
