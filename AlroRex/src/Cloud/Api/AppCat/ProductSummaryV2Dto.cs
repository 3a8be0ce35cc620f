/*
 * Per-version product summary in JSON form, similar to the migration summary but with OS variants
 * in place of its installer, architecture and return-code details. Several members carry the
 * Obsolete attribute; Newtonsoft.Json still reads and writes them as usual, but C# code that uses
 * them gets an obsolete warning. Strings and collections are optional and are dropped from output
 * when null, while value-typed members reject an explicit JSON null.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// With no required members, any JSON object, even an empty one, deserializes; absent
	/// value-typed members keep their defaults.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductSummaryV2Dto
	{
		[global::Newtonsoft.Json.JsonProperty("description", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Description { get; set; }

		[global::Newtonsoft.Json.JsonProperty("displayName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string DisplayName { get; set; }

		/// <summary>
		/// The Obsolete attribute affects only C# callers; documentationURL is still read and, when
		/// non-null, written.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("documentationURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public string DocumentationURL { get; set; }

		[global::Newtonsoft.Json.JsonProperty("iconURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string IconURL { get; set; }

		/// <summary>
		/// A missing id keeps the default Guid; an explicit null throws.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid Id { get; set; }

		[global::Newtonsoft.Json.JsonProperty("catalogFeedType", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public CatalogFeedType CatalogFeedType { get; set; }

		[global::Newtonsoft.Json.JsonProperty("keywords", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public System.Collections.Generic.ICollection<string> Keywords { get; set; }

		[global::Newtonsoft.Json.JsonProperty("language", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Language { get; set; }

		[global::Newtonsoft.Json.JsonProperty("privacyURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public string PrivacyURL { get; set; }

		[global::Newtonsoft.Json.JsonProperty("vendorName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string VendorName { get; set; }

		/// <summary>
		/// State rejects an explicit null and keeps its default when the field is absent.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("state", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public UpdateState State { get; set; }

		/// <summary>
		/// An absent lastUpdated leaves DateTime.MinValue, and nothing else in the object records
		/// that the date was never sent.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("lastUpdated", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.DateTime LastUpdated { get; set; }

		/// <summary>
		/// Each element of the osVariants array is deserialized as an OsVariant; a null collection
		/// is left out of written JSON.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("osVariants", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<OsVariant> OsVariants { get; set; }

		/// <summary>
		/// HasDeployments is obsolete but, as a bool, is still written on every serialization, as
		/// false when never set.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("hasDeployments", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public bool HasDeployments { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasSuccessDeployments", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasSuccessDeployments { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasPublisherDeployments", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasPublisherDeployments { get; set; }

		[global::Newtonsoft.Json.JsonProperty("requiresManualDownload", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool RequiresManualDownload { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isBinaryUploaded", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsBinaryUploaded { get; set; }

		/// <summary>
		/// Like the other bool flags, this obsolete one reads as false when absent and throws on an
		/// explicit null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("isAtLeastOneBinaryUploaded", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public bool IsAtLeastOneBinaryUploaded { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasDeploymentsForPreviousVersions", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasDeploymentsForPreviousVersions { get; set; }

		/// <summary>
		/// The obsolete dictionary maps string keys to string values and is omitted from output
		/// when null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("mspChildCustomersWithDeployments", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public System.Collections.Generic.IDictionary<string, string> MspChildCustomersWithDeployments { get; set; }

		/// <summary>
		/// This obsolete nullable Guid is skipped on write when null, and an absent field leaves it
		/// null on read.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("sourceCustomerId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		[global::System.Obsolete]
		public System.Guid? SourceCustomerId { get; set; }

		/// <summary>
		/// UpdateId is a second Guid, independent of Id: an absent field keeps the default, and an
		/// explicit null throws.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("updateId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid UpdateId { get; set; }
	}
}
