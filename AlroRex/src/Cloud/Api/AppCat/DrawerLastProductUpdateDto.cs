using Newtonsoft.Json;
using System;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class DrawerLastProductUpdateDto {

        [Newtonsoft.Json.JsonPropertyAttribute("updateId", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.Guid UpdateId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("state", Required = Newtonsoft.Json.Required.Always)]
        public UpdateState State { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("dateUpdated", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.DateTime DateUpdated { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("sourceCustomerId", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.Guid SourceCustomerId { get; set; }

    }

}
