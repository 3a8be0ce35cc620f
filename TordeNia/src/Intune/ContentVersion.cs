/*
 * Maps a Graph list of content versions, reading each entry's id from the value array as an
 * integer.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
	public class ContentVersions
	{
		[JsonProperty(PropertyName = "value")]
		public ICollection<ContentVersion> ContentIds { get; set; }

		[JsonProperty(PropertyName = "@odata.context")]
		public string odataContext { get; set; }

		public class ContentVersion
		{
			public int id { get; set; }
		}
	}
}
