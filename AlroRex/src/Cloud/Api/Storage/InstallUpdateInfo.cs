namespace AlroRex.Cloud.Api.Storage
{
    using System = global::System;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class InstallUpdateInfo
    {
        [Newtonsoft.Json.JsonPropertyAttribute("installUrl", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string InstallUrl { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFileInfo> UpdateFiles { get; set; }
    }
}
