using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductsBasicDataResponseDto 
	{
	    [JsonProperty("totalAmount", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public long TotalAmount { get; set; }

	    [JsonProperty("totalVariantsAmount", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public long TotalVariantsAmount { get; set; }

	    [JsonProperty("products", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<ProductBasicDataDto> Products { get; set; }

	}

}
