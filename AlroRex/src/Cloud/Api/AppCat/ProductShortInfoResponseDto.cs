/*
 * Short per-product record read from and written to JSON by Newtonsoft.Json, combining identity,
 * display strings, a nested VendorResponseDto and several classification values. No property must
 * be present: the value-typed and classification properties reject an explicit JSON null, while
 * strings, collections and the nested vendor are optional and are dropped from output when null.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// Short product version information
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductShortInfoResponseDto
	{
		/// <summary>
		/// A missing id leaves the default Guid in place on read; only an explicit null throws.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid Id { get; set; }

		[global::Newtonsoft.Json.JsonProperty("displayName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string DisplayName { get; set; }

		[global::Newtonsoft.Json.JsonProperty("vendorName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string VendorName { get; set; }

		/// <summary>
		/// The nested vendor object is deserialized with VendorResponseDto's own rules, so a field
		/// failing there fails the whole read.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("vendor", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public VendorResponseDto Vendor { get; set; }

		[global::Newtonsoft.Json.JsonProperty("iconUrl", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string IconUrl { get; set; }

		/// <summary>
		/// DisallowNull on these classification properties means a null in the JSON throws, while
		/// an absent field keeps the property's default value.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("catalogFeedType", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public CatalogFeedType CatalogFeedType { get; set; }

		/// <summary>
		/// Size is a double, so fractional JSON numbers such as 12.5 are kept as read; a missing
		/// size reads as 0.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("size", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public double Size { get; set; }

		[global::Newtonsoft.Json.JsonProperty("updateClassification", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public UpdateClassification UpdateClassification { get; set; }

		[global::Newtonsoft.Json.JsonProperty("msrcSeverity", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Severity MsrcSeverity { get; set; }

		/// <summary>
		/// CveId holds a collection of strings rather than a single value; it may be null and is
		/// then omitted from written JSON.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("cveId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<string> CveId { get; set; }

		[global::Newtonsoft.Json.JsonProperty("releaseNotes", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string ReleaseNotes { get; set; }

		/// <summary>
		/// SourceCustomerId is a nullable Guid, so unlike Id it can stay null, and a null is
		/// skipped on write instead of being emitted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("sourceCustomerId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid? SourceCustomerId { get; set; }
	}
}
