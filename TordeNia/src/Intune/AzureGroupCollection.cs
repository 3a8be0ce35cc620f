/*
 * Holds one page of groups from a Graph list response. @odata.context defaults to the beta groups
 * metadata URL, and @odata.nextLink is kept for paging.
 */
using System.Collections.Generic;
using TordeNia.Intune;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
	public class AzureGroupCollection
	{
		[JsonProperty("@odata.context")]
		public string Context
		{
			set; get;
		} = $"https://graph.microsoft.com/beta/$metadata#groups";

		public AzureGroupCollection()
		{
			this.Items = new List<AzureGroup>();
		}

		[JsonProperty("value")]
		public List<AzureGroup> Items { set; get; }

		[JsonProperty("@odata.nextLink")]
		public string NextLink
		{
			set;
			get;
		}
	}
}
