namespace AlroRex.Cloud.Api.Storage
{
    using System = global::System;
    using AlroRex.Cloud.Api.StorageUpload;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class UpdateFileFromFinalList
    {
        [Newtonsoft.Json.JsonPropertyAttribute("updateFileHash", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UpdateFileHash { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("updateFileType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public UpdateFileType UpdateFileType { get; set; }
    }


}
