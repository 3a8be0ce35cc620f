namespace AlroRex.Cloud.Api.Storage
{
    using System = global::System;
    using AlroRex.Cloud.Api.StorageUpload;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class FinalUpdateFilesList
    {
        [Newtonsoft.Json.JsonPropertyAttribute("updateId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid UpdateId { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("revisionId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int RevisionId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("updateFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<UpdateFileFromFinalList> UpdateFiles { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("areFilesModified", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool AreFilesModified { get; set; }
        
        [Newtonsoft.Json.JsonPropertyAttribute("operationType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public OperationType OperationType { get; set; }
    }
}
