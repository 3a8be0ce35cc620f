using Newtonsoft.Json;
using System;
using System.IO;
using System.Text;

namespace TordeNia.Intune
{

    /// <summary>
    /// Equality compares the script bytes, the two flags and the odata type.
    /// </summary>
    public class PowerShellScriptDetectionRule : DetectionRule
    {
        public PowerShellScriptDetectionRule()
        {
            this.odatatype = "#microsoft.graph.win32LobAppPowerShellScriptDetection";
        }

        /// <summary>
        /// Loads the script from file
        /// </summary>
        /// <param name="filename">Script filename</param>
        public PowerShellScriptDetectionRule(string filename) : this()
        {
            // UTF-8 without a BOM is used so that the BOM bytes do not end up in the encoded
            // script.
            UTF8Encoding encoding = new UTF8Encoding(false);

            // The file is decoded and then encoded again with the same encoding, so the Base64
            // text covers the script text without any BOM.
            using (StreamReader reader = new StreamReader(filename, encoding))
            {
                // Get the file contents
                string script = reader.ReadToEnd();
                // Convert to Base64 encoded string
                this.scriptContent = Convert.ToBase64String(encoding.GetBytes(script));
            }
        }

        /// <summary>
        /// Include forces false to be written, so the flag is sent even when it holds its default
        /// value.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool enforceSignatureCheck { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool runAs32Bit { get; set; }

        public string scriptContent { get; set; }

        // override object.Equals
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            PowerShellScriptDetectionRule p = obj as PowerShellScriptDetectionRule;
            if ((object)p == null)
            {
                return false;
            }

            // Return true if the fields match:
            return (this.runAs32Bit == p.runAs32Bit)
                && (this.enforceSignatureCheck == p.enforceSignatureCheck)
                && (this.scriptContent == p.scriptContent)
                && (this.odatatype == p.odatatype);
        }

        /// <summary>
        /// This hash comes from the base type and is not built from the fields Equals compares, so
        /// equal rules can hash differently in hashed collections.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

    }
}
