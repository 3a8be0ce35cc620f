using Newtonsoft.Json;

namespace TordeNia.Telemetry
{
    /// <summary>
    /// Every value is nullable and serialized with NullValueHandling.Ignore, so anything left unset
    /// is omitted from the JSON rather than written as null.
    /// </summary>
    public class ConfigMgrUsage
       : UsageData
    {
        public ConfigMgrUsage(string supportId)
        {
            SupportId = supportId;
        }

        /// <summary>
        /// SupportId of the ConfigMgr Server
        /// </summary>
        [MandatoryTelemetry]
        [JsonProperty("supportid", NullValueHandling = NullValueHandling.Ignore)]
        public string SupportId
        {
            // Set only by the constructor or from inside this assembly.
            get; internal set;
        }

        /// <summary>
        /// Applications enabled on ConfigMgr Server
        /// </summary>
        [MandatoryTelemetry]
        [JsonProperty("applicationsenabled", NullValueHandling = NullValueHandling.Ignore)]
        public bool? ApplicationsEnabled
        {
            get; set;
        }

        /// <summary>
        /// Count of Active ConfigMgr Client Devices in MELBEREN-linked ConfigMgr instance
        /// </summary>
        [MandatoryTelemetry]
        [JsonProperty("configmgrdevicecountactive", NullValueHandling = NullValueHandling.Ignore)]
        public int? ConfigMgrDeviceCountActive
        {
            get; set;
        }

        /// <summary>
        /// Count of ConfigMgr Client Devices in MELBEREN-linked ConfigMgr instance independent of the discovery record's active flag
        /// </summary>
        [MandatoryTelemetry]
        [JsonProperty("configmgrdevicecountraw", NullValueHandling = NullValueHandling.Ignore)]
        public int? ConfigMgrDeviceCountRaw
        {
            get; set;
        }

        /// <summary>
        /// Flag to indicate a database mismatch between the MELBEREN Client Database and the SCCM database
        /// </summary>
        [JsonProperty("configmgrsourceinvalid", NullValueHandling = NullValueHandling.Ignore)]
        public bool? ConfigmgrSourceInvalid
        {
            // ConfigmgrSourceInvalid, ErrorSccmApps, both product counts and the four properties
            // below carry no MandatoryTelemetry attribute, unlike SupportId, the device counts and
            // the build numbers.
            get; set;
        }

        /// <summary>
        /// Errors during creation of SCCM applications
        /// </summary>
        [JsonProperty("errorsccmapps", NullValueHandling = NullValueHandling.Ignore)]
        public string ErrorSccmApps
        {
            get; set;
        }

        /// <summary>
        /// Count of MELBEREN products enabled to be enrolled in ConfigMgr
        /// </summary>
        [JsonProperty("productsenabledsccm", NullValueHandling = NullValueHandling.Ignore)]
        public int? ProductsEnabledSccm
        {
            get; set;
        }

        /// <summary>
        /// Count of custom MELBEREN products enabled to be enrolled in ConfigMgr
        /// </summary>
        [JsonProperty("customproductsenabledsccm", NullValueHandling = NullValueHandling.Ignore)]
        public int? CustomProductsEnabledSccm
        {
            get; set;
        }

        /// <summary>
        /// ConfigMgr Server Build Version Number
        /// </summary>
        [MandatoryTelemetry]
        [JsonProperty("sccmbuild", NullValueHandling = NullValueHandling.Ignore)]
        public string SccmBuild
        {
            get; set;
        }

        /// <summary>
        /// ConfigMgr Console Build Version Number
        /// </summary>
        [MandatoryTelemetry]
        [JsonProperty("sccmconsolebuild", NullValueHandling = NullValueHandling.Ignore)]
        public string SccmConsoleBuild
        {
            get; set;
        }

        /// <summary>
        /// The payload key comes from JsonProperty, not from the property name. Renaming the
        /// property leaves the JSON key unchanged, but editing this string changes it.
        /// </summary>
        [JsonProperty("sccmcallwsuscleanup", NullValueHandling = NullValueHandling.Ignore)]
        public bool? SccmcAllWsusCleanup
        {
            get; set;
        }

        [JsonProperty("sccmcallwsusdeleteobseleteupdates", NullValueHandling = NullValueHandling.Ignore)]
        public bool? SccmcAllWsusDeleteObseleteUpdates
        {
            get; set;
        }

        [JsonProperty("sccmcallwsusindexing", NullValueHandling = NullValueHandling.Ignore)]
        public bool? SccmcAllWsusIndexing
        {
            get; set;
        }

        [JsonProperty("supcertificatemanagement", NullValueHandling = NullValueHandling.Ignore)]
        public int? SupCertificateManagement
        {
            get; set;
        }
    }
}
