using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class PublicAppDataForCveProjectionDto 
	{

	    [JsonProperty("productId", Required = Required.Always)]
	    [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
	    public System.Guid ProductId { get; set; }

	    [JsonProperty("productName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string ProductName { get; set; }

	    [JsonProperty("vendorName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string VendorName { get; set; }

	    /// <summary>
	    /// Key = Version string, Value = list of cve matching patterns. NOTE: This data is not guarantueed. Always run a local cve match engine to ensure you have all CVEs on all the latest versions available in the catalog.
	    /// </summary>
	    [JsonProperty("versionCves", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.IDictionary<string, System.Collections.Generic.ICollection<string>> VersionCves { get; set; }

	}


	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class PublicAppDataForCveProjectionResponse 
	{

	    [JsonProperty("publicAppDataForCveProjectionDtos", Required = Required.AllowNull)]
	    public System.Collections.Generic.ICollection<PublicAppDataForCveProjectionDto> PublicAppDataForCveProjectionDtos { get; set; }

	}

}
