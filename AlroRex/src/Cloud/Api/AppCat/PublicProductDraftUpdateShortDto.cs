using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	/// <summary>
	/// Returns a product update that does not contain any product information, just a minimal amount of data, aimed for listing when want to look for existing data.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class PublicProductDraftUpdateShortDto 
	{

	    /// <summary>The unique ID.</summary>
	    [JsonProperty("id", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Id { get; set; }

	    /// <summary>
	    /// Static catalog category id, this is generated on server side.
	    /// </summary>
	    [JsonProperty("categoryId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Guid CategoryId { get; set; }

	    [JsonProperty("productName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string ProductName { get; set; }

	    [JsonProperty("version", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Version { get; set; }

	    [JsonProperty("previousVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string PreviousVersion { get; set; }

	    [JsonProperty("installerType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public InstallerType InstallerType { get; set; }

	    [JsonProperty("language", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Language { get; set; }

	    [JsonProperty("architecture", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public RequirementArchitecture Architecture { get; set; }

	    [JsonProperty("installContext", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public InstallationBehavior? InstallContext { get; set; }

	    [JsonProperty("osType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public OSType OsType { get; set; }

	    /// <summary>This is a proxy information, no personal can be included.</summary>
	    [JsonProperty("createdByEmail", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string CreatedByEmail { get; set; }

	    [JsonProperty("lastUpdated", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.DateTime LastUpdated { get; set; }

	    [JsonProperty("createdAt", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public System.DateTime CreatedAt { get; set; }

	    [JsonProperty("status", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public PublicAppDraftStatus Status { get; set; }

	    [JsonProperty("isPreDraft", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public bool IsPreDraft { get; set; }

	}

}
