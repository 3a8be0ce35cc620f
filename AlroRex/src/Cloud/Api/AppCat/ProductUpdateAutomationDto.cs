using Newtonsoft.Json;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	/// <summary>
	/// This DTO is used when a patch automation is updating a latest version.
	/// 
	/// If a backup was made, it will be stored in the product update entity it self. (Must store Product id +id + revision id + forcefully owerwrite if alleady exists).
	/// 
	/// A new product update will be created, and this will be made the latest one.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductUpdateAutomationDto 
	{

	    /// <summary>Gets or sets the product id of the product that needs to be updated.</summary>
	    [JsonProperty("id", Required = Required.AllowNull)]
	    public string Id { get; set; }

	    /// <summary>
	    /// The revision id of the product entity that needs to be updated. This is used to ensure that the latest version is updated.
	    /// If the latest version has changed, the update will fail.
	    /// </summary>
	    [JsonProperty("revisionId", Required = Required.Always)]
	    public int RevisionId { get; set; }

	    /// <summary>Optional notes about the update.</summary>
	    [JsonProperty("notes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Notes { get; set; }

	    /// <summary>
	    /// The email of the user who is making this update.
	    /// 
	    /// This is a work around until we have Entra ID / Oauth2 implemented for API calls.
	    /// 
	    /// Mostly used for backwards compability with existing patch automations, out client code will always use the email claim from the auth token to ensure that the email is correct and cannot be spoofed.
	    /// </summary>
	    [JsonProperty("userEmail", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string UserEmail { get; set; }

	    /// <summary>
	    /// The customer id of the backup customer that this product update is coming from.
	    /// 
	    /// This is used to automatically revert the change in the backup apps if there is a problem.
	    /// </summary>
	    [JsonProperty("customerId", Required = Required.Always)]
	    [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
	    public System.Guid CustomerId { get; set; }

	    /// <summary>Will a new version be marked as the latest if this automation is ran successfull.</summary>
	    [JsonProperty("isLatest", Required = Required.Always)]
	    public bool IsLatest { get; set; }

	    /// <summary>Determine the type of the update feed that comes with the automation.</summary>
	    [JsonProperty("catalogFeedType", Required = Required.Always)]
	    public CatalogFeedType CatalogFeedType { get; set; }

	    /// <summary>Contains product details for the update.</summary>
	    [JsonProperty("product", Required = Required.AllowNull)]
	    public ProductAutomationDto Product { get; set; }

	    /// <summary>Contains the required details about the update its self.</summary>
	    [JsonProperty("update", Required = Required.AllowNull)]
	    public UpdateAutomationDto Update { get; set; }

	    /// <summary>A collection of CPE URI applicability rules for the update.</summary>
	    [JsonProperty("applicability", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<string> Applicability { get; set; }
	}

}
