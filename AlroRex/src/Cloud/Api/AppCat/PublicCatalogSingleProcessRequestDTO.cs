using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class PublicCatalogSingleProcessRequestDTO 
	{
	    [JsonProperty("categoryId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Guid CategoryId { get; set; }

	    [JsonProperty("packageId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Guid PackageId { get; set; }

	    [JsonProperty("downloadUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string DownloadUrl { get; set; }

	}

}
