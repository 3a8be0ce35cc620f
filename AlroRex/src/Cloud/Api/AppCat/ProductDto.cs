/*
 * Holds one catalog app's descriptive data as a plain property bag that Newtonsoft.Json reads and
 * writes under the camel-case names given in each JsonProperty attribute. DisplayName, IconURL,
 * Language and VendorId must be present and non-null in incoming JSON, or deserialization throws;
 * a null in any of the three strings also makes serialization throw. The other properties are
 * optional and are left out of written JSON when null.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// App object
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductDto
	{
		/// <summary>
		/// Id may be missing from incoming JSON, in which case it keeps the default Guid, but an
		/// explicit null makes deserialization throw; as a value type it is always written.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid Id { get; set; }

		[global::Newtonsoft.Json.JsonProperty("description", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Description { get; set; }

		/// <summary>
		/// The DataAnnotations Required check rejects null, empty or whitespace-only strings when a
		/// validator runs, which is stricter than Required.Always, since that accepts an empty
		/// string.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("displayName", Required = global::Newtonsoft.Json.Required.Always)]
		[global::System.ComponentModel.DataAnnotations.Required]
		public string DisplayName { get; set; }

		[global::Newtonsoft.Json.JsonProperty("documentationURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string DocumentationURL { get; set; }

		[global::Newtonsoft.Json.JsonProperty("iconURL", Required = global::Newtonsoft.Json.Required.Always)]
		[global::System.ComponentModel.DataAnnotations.Required]
		public string IconURL { get; set; }

		/// <summary>
		/// Keywords deserializes from a JSON array of strings; a null collection is omitted on
		/// write rather than emitted as null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("keywords", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<string> Keywords { get; set; }

		[global::Newtonsoft.Json.JsonProperty("language", Required = global::Newtonsoft.Json.Required.Always)]
		[global::System.ComponentModel.DataAnnotations.Required]
		public string Language { get; set; }

		[global::Newtonsoft.Json.JsonProperty("privacyURL", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string PrivacyURL { get; set; }

		/// <summary>
		/// A missing or null vendorId makes deserialization fail; being a Guid it can never be
		/// null, so it is always written.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("vendorId", Required = global::Newtonsoft.Json.Required.Always)]
		[global::System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
		public System.Guid VendorId { get; set; }

		[global::Newtonsoft.Json.JsonProperty("developer", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Developer { get; set; }

		[global::Newtonsoft.Json.JsonProperty("owner", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Owner { get; set; }

		[global::Newtonsoft.Json.JsonProperty("intuneNotes", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string IntuneNotes { get; set; }
	}
}
