using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
    #pragma warning disable // Disable all warnings

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_512 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA512 { get; set; }

        [Newtonsoft.Json.JsonProperty("MD5", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MD5 { get; set; }

        [Newtonsoft.Json.JsonProperty("RIPEMD160", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RIPEMD160 { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms2
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_512 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA512 { get; set; }

        [Newtonsoft.Json.JsonProperty("MD5", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MD5 { get; set; }

        [Newtonsoft.Json.JsonProperty("RIPEMD160", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RIPEMD160 { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms3
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_512 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA512 { get; set; }

        [Newtonsoft.Json.JsonProperty("MD5", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MD5 { get; set; }

        [Newtonsoft.Json.JsonProperty("RIPEMD160", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RIPEMD160 { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms4
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_512 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA512 { get; set; }

        [Newtonsoft.Json.JsonProperty("MD5", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MD5 { get; set; }

        [Newtonsoft.Json.JsonProperty("RIPEMD160", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RIPEMD160 { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms5
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_256 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA3_512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA3_512 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA384", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA384 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA512", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA512 { get; set; }

        [Newtonsoft.Json.JsonProperty("MD5", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MD5 { get; set; }

        [Newtonsoft.Json.JsonProperty("RIPEMD160", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RIPEMD160 { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms6
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("ScupDigest", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ScupDigest { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class HashAlgorithms7
    {
        [Newtonsoft.Json.JsonProperty("SHA1", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SHA1 { get; set; }

        [Newtonsoft.Json.JsonProperty("SHA256", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SHA256 { get; set; }

        [Newtonsoft.Json.JsonProperty("ScupDigest", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool ScupDigest { get; set; }

    }

}
