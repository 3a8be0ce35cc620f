/*
 * Models Intune Win32 app detection rules as Graph JSON: the empty base type lets one array hold
 * different rule kinds, and the PowerShell subclass loads a script from disk and stores it as
 * base64.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using System.Text;

namespace CyraTia
{
    // This custom class was added to the Detection Rules Class to enforce signcheck and 32bit execution
    //https://github.com/microsoftgraph/powershell-intune-samples/blob/master/LOB_Application/Create_LOB_Mobile_App.ps1
    //https://github.com/microsoftgraph/powershell-intune-samples/blob/master/WDA/Create_and_assign_custom_WDA.ps1
    public class DetectionRule
    {

    }
    public class PowerShellScriptDetectionRule : DetectionRule
    {
        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }
        /// <summary>
        /// The file constructor chains here first, so the type tag is set before the script is
        /// read.
        /// </summary>
        public PowerShellScriptDetectionRule() { odatatype = "#microsoft.graph.win32LobAppPowerShellScriptDetection"; }// "#microsoft.graph.win32LobAppPowerShellScriptDetection",
        public PowerShellScriptDetectionRule(string filename) : this()
        {
            using (StreamReader sr = new StreamReader(filename, Encoding.GetEncoding(1252)))
            {
                string contents = sr.ReadToEnd();
                // The text is re-encoded with the same code page it was read with, so the base64
                // payload holds Windows-1252 bytes.
                scriptContent = Convert.ToBase64String(Encoding.GetEncoding(1252).GetBytes(contents));
            }
        }


        /// <summary>
        /// Include writes false even when the serializer skips default values, so both flags always
        /// appear in the JSON.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool enforceSignatureCheck { get; set; }//false
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool runAs32Bit { get; set; }//false
        public string scriptContent { get; set; }//base64 encoded version of the script
    }
}
