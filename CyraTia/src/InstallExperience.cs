using Newtonsoft.Json;
using System;

namespace CyraTia
{
    /// <summary>
    /// The following sub-attributes represent the details for how an app should be installed on a device. They are populated after creating a mobileApp object of 
    /// a specific type with a PATCH request on the endpoint https://graph.microsoft.com/beta/deviceAppManagement/mobileApps/{appID}. Except where specifically noted below in the
    /// API table, the possible values accepted for each of these sub-attributes are as follows: 
    /// 
    /// Attribute            Type                                Description 
    ///deviceRestartBehavior microsoft.graph.win32LobAppRestartBehavior   Allows admins to specify restart behavior of the Windows app. Possible values are: basedOnReturnCode, suppress, allow, force
    ///runAsAccount          microsoft.graph.win32LobAppRunAsAccount       Indicates PowerShell script run account 
    /// </summary>
    public class InstallExperience
    {
        /// <summary>
        /// Default runAsAccount is system and deviceRestartBehavior is basedOnReturnCode, the zero
        /// members of each enum.
        /// </summary>
        public InstallExperience()
        {
            odatatype = "#microsoft.graph.win32LobAppInstallExperience";
        }

        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }

        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum RunAsAccountType { system, user }

        /// <summary>
        /// Include writes system even though it is the default value 0.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public RunAsAccountType runAsAccount { get; set; }

        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))] //json serialization -> converts enum to string
        public enum Win32LobAppRestartBehavior{ basedOnReturnCode, allow, suppress, force } // "deviceRestartBehavior": "basedOnReturnCode",

        /// <summary>
        /// Include keeps basedOnReturnCode (value 0) in the payload.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppRestartBehavior deviceRestartBehavior { get; set; }//"basedOnReturnCode"
    }
}
