/*
 * Wraps one Graph list response: the @odata.context string and the value array of directory
 * objects. The list starts empty rather than null.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
	public class AzureDirectoryObjectCollection
	{
		public AzureDirectoryObjectCollection()
		{
			this.Items = new List<AzureDirectoryObject>();
		}

		[JsonProperty("@odata.context")]
		public string Context { set; get; }

		[JsonProperty("value")]
		public List<AzureDirectoryObject> Items { set; get; }
	}
}
