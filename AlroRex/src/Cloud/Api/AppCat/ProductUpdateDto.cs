using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	/// <summary>
	/// We use this now when updating the product
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductUpdateDto 
	{
	    [JsonProperty("product", Required = Required.Always)]
	    [System.ComponentModel.DataAnnotations.Required()]
	    public ProductDto Product { get; set; } = new ProductDto();

	    [JsonProperty("update", Required = Required.Always)]
	    [System.ComponentModel.DataAnnotations.Required()]
	    public UpdateDto Update { get; set; } = new UpdateDto();

	    [JsonProperty("applicability", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<string> Applicability { get; set; }

	    [JsonProperty("catalogFeedType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public CatalogFeedType CatalogFeedType { get; set; }

	    [JsonProperty("isLatest", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public bool IsLatest { get; set; }

	    [JsonProperty("notes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Notes { get; set; }

	    [JsonProperty("userEmail", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string UserEmail { get; set; }

	    [JsonProperty("revisionId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public int RevisionId { get; set; }

	    [JsonProperty("accessType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public CustomAppAccessType AccessType { get; set; }

	    [JsonProperty("customersWithAccess", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<System.Guid> CustomersWithAccess { get; set; }

	}

}
