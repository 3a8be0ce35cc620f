/*
 * Models an app found on managed devices, with its name, version, platform and device count, and
 * derives from Model<DetectedApp>. DetectedAppCollection wraps one Graph page of these, defaulting
 * @odata.context to the beta detectedApps metadata URL and keeping @odata.nextLink for the
 * following page.
 */
using LiteDB;
using Newtonsoft.Json;
using evlaDex.Shared.Models;
using System.Collections.Generic;

namespace TordeNia.Intune
{
	public class DetectedApp : Model<DetectedApp>
	{
		public string id { get; set; }

		public string deviceName { get; set; }

		public int deviceCount { get; set; }

		public string displayName { get; set; }

		public string platform { get; set; }

		public string version { get; set; }

		public override string ToString()
		{
			// For example, 12 devices running Editor 1.2 give DetectedApp: 12 * Editor (1.2).
			return $"DetectedApp: {deviceCount} * {displayName} ({version})";
		}
	}

	public class DetectedAppCollection
	{
		[JsonProperty("@odata.context")]
		public string Context
		{
			set; get;
		} = $"https://graph.microsoft.com/beta/$metadata#detectedApps";

		public DetectedAppCollection()
		{
			this.Items = new List<DetectedApp>();
		}

		[JsonProperty("value")]
		public List<DetectedApp> Items { set; get; }

		[JsonProperty("@odata.nextLink")]
		public string NextLink
		{
			set;
			get;
		}

	}
}
