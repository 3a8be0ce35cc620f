/*
 * Compact product summary holding an id, a display name, an icon URL and four bool status flags,
 * read and written as JSON by Newtonsoft.Json.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductSummaryShortDto
	{
		/// <summary>
		/// A missing id keeps its default Guid; only an explicit null fails the read.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid Id { get; set; }

		/// <summary>
		/// AllowNull makes displayName mandatory in incoming JSON though its value may be null, and
		/// without NullValueHandling.Ignore a null is written out as an explicit null instead of
		/// being omitted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("displayName", Required = global::Newtonsoft.Json.Required.AllowNull)]
		public string DisplayName { get; set; }

		[global::Newtonsoft.Json.JsonProperty("iconURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string IconURL { get; set; }

		/// <summary>
		/// The four flags are non-nullable bools, so they are always serialized; an absent field
		/// reads as false and an explicit null throws.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("requiresManualDownload", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool RequiresManualDownload { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isBinaryUploaded", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsBinaryUploaded { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isAtLeastOneBinaryUploaded", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsAtLeastOneBinaryUploaded { get; set; }

		[global::Newtonsoft.Json.JsonProperty("hasDeploymentsForPreviousVersions", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool HasDeploymentsForPreviousVersions { get; set; }
	}
}
