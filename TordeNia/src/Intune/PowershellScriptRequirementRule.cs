using System;
using System.IO;
using System.Text;

namespace TordeNia.Intune
{
    public class PowershellScriptRequirementRule : RequirementRule
    {
        public PowershellScriptRequirementRule()
        {
            odatatype = "#microsoft.graph.win32LobAppPowerShellScriptRequirement";
        }

        /// <summary>
        /// Reads the script as UTF-8 without a BOM and stores it Base64-encoded, the form Graph
        /// expects for scriptContent.
        /// </summary>
        public PowershellScriptRequirementRule(string filename)
            : this()
        {
            // The encoding has no BOM so no marker bytes are added before the script when it is
            // re-encoded.
            var encoding = new UTF8Encoding(false);
            using (var sr = new StreamReader(filename, encoding))
            {
                var s = sr.ReadToEnd();
                // Re-encoding through the same encoding means the Base64 holds the script text
                // only, without any BOM it started with.
                scriptContent = Convert.ToBase64String(encoding.GetBytes(s));
            }
        }

        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public PelbeFen.Enums.Win32LobAppPowerShellScriptDetectionType detectionType { get; set; }

        /// <summary>
        /// displayName and scriptContent start empty rather than null, so they serialize as empty
        /// strings.
        /// </summary>
        public string displayName { get; set; } = string.Empty;

        /// <summary>
        /// A value indicating whether the script signature needs to be checked. The default value is false.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public bool enforceSignatureCheck { get; set; }

        public string scriptContent { get; set; } = string.Empty;

        /// <summary>
        /// A value indicating whether the powershell script should run as 32-bit. The default value is false.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public bool runAs32Bit { get; set; }

        /// <summary>
        /// The Run As Account for the PowerShell script.  Can be system or user. 
        /// </summary>
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public PelbeFen.Enums.RunAsAccountType runAsAccount { get; set; }
        /// <summary>
        /// Equality covers the script, flags, detection settings and base fields; displayName and
        /// runAsAccount are not compared.
        /// </summary>
        public override bool Equals(System.Object obj)
        {
            // If parameter is null return false.
            if (obj == null)
            {
                return false;
            }

            // If parameter cannot be cast to PowershellScriptRequirementRule return false.
            if (!(obj is PowershellScriptRequirementRule p))
            {
                return false;
            }

            // Return true if the fields match:
            return (runAs32Bit == p.runAs32Bit) && (detectionValue == p.detectionValue) && (enforceSignatureCheck == p.enforceSignatureCheck) && (scriptContent == p.scriptContent) && (odatatype == p.odatatype) && (detectionType == p.detectionType) && (@operator == p.@operator);
        }

        /// <summary>
        /// Hashing is by reference, so equal rules may hash differently.
        /// </summary>
        public override int GetHashCode() => base.GetHashCode();
    }
}
