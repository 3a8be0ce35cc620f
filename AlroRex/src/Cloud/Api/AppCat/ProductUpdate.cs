/*
 * Describes one revision of a product together with its nested ProductDto, Approval and Update
 * objects and its access settings, exchanged as JSON through Newtonsoft.Json. Nested objects and
 * collections are optional and skipped when null, while scalar members reject an explicit null and
 * keep their defaults when absent. The nested ProductDto brings its own Required.Always rules, so
 * a product object lacking displayName, iconURL, language or vendorId fails the whole
 * deserialization.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductUpdate
	{
		/// <summary>
		/// RevisionId is an int: an absent revisionId reads as 0, and a value outside the int range
		/// makes the read throw.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("revisionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int RevisionId { get; set; }

		[global::Newtonsoft.Json.JsonProperty("notes", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Notes { get; set; }

		[global::Newtonsoft.Json.JsonProperty("userEmail", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string UserEmail { get; set; }

		/// <summary>
		/// CustomerId keeps the default Guid when absent and throws on an explicit null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("customerId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Guid CustomerId { get; set; }

		[global::Newtonsoft.Json.JsonProperty("isLatest", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsLatest { get; set; }

		[global::Newtonsoft.Json.JsonProperty("catalogFeedType", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public CatalogFeedType CatalogFeedType { get; set; }

		/// <summary>
		/// A product object that is present must satisfy ProductDto's required fields; a null or
		/// missing product just leaves this property null.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("product", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public ProductDto Product { get; set; }

		/// <summary>
		/// Approvals holds a single Approval object, not a collection; it may be null and is then
		/// omitted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("approvals", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Approval Approvals { get; set; }

		[global::Newtonsoft.Json.JsonProperty("update", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Update Update { get; set; }

		/// <summary>
		/// AccessType rejects an explicit null in the JSON and keeps its default when absent.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("accessType", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public CustomAppAccessType AccessType { get; set; }

		/// <summary>
		/// CustomersWithAccess is stored independently of AccessType; this class does not check
		/// that the list fits the access type.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("customersWithAccess", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<System.Guid> CustomersWithAccess { get; set; }

		/// <summary>
		/// IsMigrationApp is a non-nullable bool, so it reads as false when absent and is always
		/// written.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("isMigrationApp", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsMigrationApp { get; set; }
	}
}
