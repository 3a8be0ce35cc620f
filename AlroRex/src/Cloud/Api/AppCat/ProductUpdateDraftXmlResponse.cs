using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductUpdateDraftXmlResponse 
	{
	    [JsonProperty("sdpXml", Required = Required.AllowNull)]
	    public string SdpXml { get; set; }

	    [JsonProperty("spXml", Required = Required.AllowNull)]
	    public string SpXml { get; set; }

	}

}
