using System.Collections.Generic;

namespace AlroRex.Cloud.Api.AppCat
{
    /// <summary>Definition of the public update for a product</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class EditDraftPublicProductUpdateDto 
    {
   
        [Newtonsoft.Json.JsonPropertyAttribute("draft", Required = Newtonsoft.Json.Required.AllowNull)]
        public DraftPublicProductUpdateDto Draft { get; set; }
    
   
        [Newtonsoft.Json.JsonPropertyAttribute("approval", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Approval Approval { get; set; }
    
   
        [Newtonsoft.Json.JsonPropertyAttribute("headers", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<AdditionalBrowserHeaderDto> Headers { get; set; }
    
        [Newtonsoft.Json.JsonPropertyAttribute("headersRequired", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool HeadersRequired { get; set; }
    }

}
