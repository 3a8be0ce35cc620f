using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	/// <summary>
	/// This DTO is here to let you view a grouped set of draft product updates. The response is product based, so you get basic info about the product and related draft updates.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class PublicProductDraftUpdatesGroupedResponseDto 
	{

	    [JsonProperty("productId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Guid ProductId { get; set; }

	    [JsonProperty("productName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string ProductName { get; set; }

	    [JsonProperty("iconURL", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string IconURL { get; set; }

	    [JsonProperty("lastUpdated", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.DateTime LastUpdated { get; set; }

	    [JsonProperty("createdAt", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.DateTime CreatedAt { get; set; }

	    [JsonProperty("updates", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<AlroRex.Cloud.Api.AppCat.PublicProductDraftUpdateShortDto> Updates { get; set; }

	}

}
