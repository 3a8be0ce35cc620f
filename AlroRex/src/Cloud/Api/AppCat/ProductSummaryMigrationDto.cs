/*
 * Flattened summary of one product version with its deployment, binary and installation details,
 * mapped to JSON by Newtonsoft.Json. No property must be present: strings, collections, the
 * dictionary and the nullable SourceCustomerId are omitted from output when null. The Guids,
 * flags, date and classification values reject an explicit null but fall back to their defaults
 * when absent. Because the bool properties are value types they are always written, so a consumer
 * of the JSON cannot tell false from never set.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// An empty JSON object deserializes into an instance whose strings and collections are null,
	/// flags are false, Guids hold their default and LastUpdated is DateTime.MinValue.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductSummaryMigrationDto
	{
		[global::Newtonsoft.Json.JsonProperty("description", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Description { get; set; }

		[global::Newtonsoft.Json.JsonProperty("displayName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string DisplayName { get; set; }

		/// <summary>
		/// Version and MatchedVersion are stored as plain strings; this class does no parsing or
		/// comparison of the two.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("version", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Version { get; set; }

		[global::Newtonsoft.Json.JsonProperty("matchedVersion", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string MatchedVersion { get; set; }

		[global::Newtonsoft.Json.JsonProperty("documentationURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string DocumentationURL { get; set; }

		[global::Newtonsoft.Json.JsonProperty("iconURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string IconURL { get; set; }

		/// <summary>
		/// Id and UpdateId are separate Guids; a missing one keeps its default rather than failing,
		/// and an explicit null throws.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid Id { get; set; }

		/// <summary>
		/// CatalogFeedType rejects a null in the JSON and keeps its default when the field is
		/// absent.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("catalogFeedType", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public CatalogFeedType CatalogFeedType { get; set; }

		[global::Newtonsoft.Json.JsonProperty("keywords", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<string> Keywords { get; set; }

		[global::Newtonsoft.Json.JsonProperty("language", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Language { get; set; }

		[global::Newtonsoft.Json.JsonProperty("privacyURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string PrivacyURL { get; set; }

		[global::Newtonsoft.Json.JsonProperty("vendorName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string VendorName { get; set; }

		/// <summary>
		/// State rejects an explicit null in the JSON; when absent it keeps the property's default.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("state", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public UpdateState State { get; set; }

		/// <summary>
		/// Languages is a separate collection from the single Language string above; both are
		/// optional and written only when non-null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("languages", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<string> Languages { get; set; }

		/// <summary>
		/// These typed collections convert each JSON array element into the element type, so with
		/// default serializer settings an element that cannot convert makes the whole read throw.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("architectures", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<RequirementArchitecture> Architectures { get; set; }

		[global::Newtonsoft.Json.JsonProperty("installerTypes", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<InstallerType> InstallerTypes { get; set; }

		[global::Newtonsoft.Json.JsonProperty("installContexts", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<InstallationBehavior> InstallContexts { get; set; }

		[global::Newtonsoft.Json.JsonProperty("capabilities", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<BinaryCapability> Capabilities { get; set; }

		/// <summary>
		/// A missing lastUpdated leaves DateTime.MinValue; the resulting Kind depends on the
		/// serializer's date settings and on any offset in the JSON text.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("lastUpdated", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.DateTime LastUpdated { get; set; }

		/// <summary>
		/// Deployments holds the detailed records, while the bool flags below are separate fields;
		/// this class does not derive one from the other, so their agreement depends on whoever
		/// fills them.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("deployments", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<DeploymentStatusDto> Deployments { get; set; }

		/// <summary>
		/// Each flag is a non-nullable bool: an absent field reads as false, an explicit null
		/// throws, and the value is written on every serialization.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("hasDeployments", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasDeployments { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasSuccessDeployments", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasSuccessDeployments { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasPublisherDeployments", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasPublisherDeployments { get; set; }

		[global::Newtonsoft.Json.JsonProperty("requiresManualDownload", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool RequiresManualDownload { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isBinaryUploaded", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsBinaryUploaded { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isAtLeastOneBinaryUploaded", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsAtLeastOneBinaryUploaded { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasDeploymentsForPreviousVersions", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasDeploymentsForPreviousVersions { get; set; }

		/// <summary>
		/// Keys and values are both strings in a JSON object; a null dictionary is omitted on
		/// write.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("mspChildCustomersWithDeployments", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.IDictionary<string, string> MspChildCustomersWithDeployments { get; set; }

		/// <summary>
		/// Being nullable, SourceCustomerId can be left out entirely, unlike the DisallowNull Guids
		/// around it.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("sourceCustomerId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid? SourceCustomerId { get; set; }

		[global::Newtonsoft.Json.JsonProperty("updateId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid UpdateId { get; set; }

		/// <summary>
		/// Return codes travel as an array of ReturnCodeDto objects, each read with that type's
		/// rules; the collection may be null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("returnCodes", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<ReturnCodeDto> ReturnCodes { get; set; }

		/// <summary>
		/// The install command line is carried as one raw string, with no splitting or quoting done
		/// here.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("installCommandLine", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string InstallCommandLine { get; set; }

		/// <summary>
		/// IsLatest and IsEOL are independent flags; the class enforces no relation between them.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("isLatest", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsLatest { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isEOL", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsEOL { get; set; }
	}
}
