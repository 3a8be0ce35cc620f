/*
 * Wraps an optional collection of product GUIDs as productIds in JSON; a null collection is
 * omitted on write, and an absent one leaves the property null on read.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// Product Request
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductIdsDto
	{
		[global::Newtonsoft.Json.JsonProperty("productIds", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<System.Guid> ProductIds { get; set; }
	}
}
