namespace AlroRex.Cloud.Api.AppCat
{
	using System = global::System;

	/// <summary>
	/// Product name and ID object
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductNameIdDto
	{
		/// <summary>
		/// Id of the product.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Always)]
		[global::System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
		public System.Guid Id { get; set; }

		/// <summary>
		/// Name of the product.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("name", Required = global::Newtonsoft.Json.Required.AllowNull)]
		public string Name { get; set; }
	}
}
