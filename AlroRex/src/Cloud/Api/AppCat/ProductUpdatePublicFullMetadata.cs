using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductUpdatePublicFullMetadata 
	{
	    [JsonProperty("revisionId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public int RevisionId { get; set; }

	    [JsonProperty("notes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Notes { get; set; }

	    [JsonProperty("userEmail", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string UserEmail { get; set; }

	    [JsonProperty("customerId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Guid CustomerId { get; set; }

	    [JsonProperty("isLatest", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public bool IsLatest { get; set; }

	    [JsonProperty("catalogFeedType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public CatalogFeedType CatalogFeedType { get; set; }

	    [JsonProperty("product", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public ProductDto Product { get; set; }

	    [JsonProperty("approvals", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public Approval Approvals { get; set; }

	    [JsonProperty("update", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public Update Update { get; set; }

	    [JsonProperty("accessType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public CustomAppAccessType AccessType { get; set; }

	    [JsonProperty("customersWithAccess", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<System.Guid> CustomersWithAccess { get; set; }

	    [JsonProperty("isMigrationApp", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public bool IsMigrationApp { get; set; }

	    [JsonProperty("applicability", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<string> Applicability { get; set; }

	    [JsonProperty("supersededPackages", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<System.Guid> SupersededPackages { get; set; }

	    [JsonProperty("originalProperties", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public OriginalProperties OriginalProperties { get; set; }

	    [JsonProperty("generateXmlWithOriginalProperties", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public bool GenerateXmlWithOriginalProperties { get; set; }

	    [JsonProperty("additionalHeaders", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<AlroRex.Cloud.Api.AppCat.AdditionalBrowserHeaderEntity> AdditionalHeaders { get; set; }

	}

}
