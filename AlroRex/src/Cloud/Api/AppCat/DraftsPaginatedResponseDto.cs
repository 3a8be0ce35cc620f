namespace AlroRex.Cloud.Api.AppCat
{
    /// <summary>Paginated response of public update drafts</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class DraftsPaginatedResponseDto 
    {
   
        [Newtonsoft.Json.JsonPropertyAttribute("totalAmount", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long TotalAmount { get; set; } 
   
        [Newtonsoft.Json.JsonPropertyAttribute("totalVariantsAmount", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long TotalVariantsAmount { get; set; } 
   
   
        [Newtonsoft.Json.JsonPropertyAttribute("products", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<PublicProductDraftUpdatesGroupedResponseDto> Products { get; set; } 
    }

}
