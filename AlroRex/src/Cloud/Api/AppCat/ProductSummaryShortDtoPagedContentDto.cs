/*
 * Wraps one page of ProductSummaryShortDto items together with the skip, limit and total count
 * that accompany it, all mapped to JSON by Newtonsoft.Json.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductSummaryShortDtoPagedContentDto
	{
		/// <summary>
		/// Data may be null or absent, and a null is omitted on write; each element follows
		/// ProductSummaryShortDto's rules, including its required displayName.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("data", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<ProductSummaryShortDto> Data { get; set; }

		[global::Newtonsoft.Json.JsonProperty("skip", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int Skip { get; set; }

		[global::Newtonsoft.Json.JsonProperty("limit", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int Limit { get; set; }

		/// <summary>
		/// TotalResults is a long while Skip and Limit are int, so a total above 2,147,483,647
		/// still reads, whereas a skip or limit that large makes deserialization throw.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("totalResults", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public long TotalResults { get; set; }
	}
}
