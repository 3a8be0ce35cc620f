/*
 * Carries an optional list of update GUIDs under the JSON name updateIds; a null list is omitted
 * on write, and an absent one leaves the property null on read.
 */
namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// Product icon
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductIconDto
	{
		[global::Newtonsoft.Json.JsonProperty("updateIds", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public System.Collections.Generic.ICollection<System.Guid> UpdateIds { get; set; }
	}
}
