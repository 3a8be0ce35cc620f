/*
 * Carries a precomputed index of product Guids, grouped into many named lists, plus a product
 * count, a Guid-to-string map and an index id, all serialized to JSON under fixed camel-case names
 * through Newtonsoft. Each list starts empty, so a freshly built index serializes every list as []
 * rather than null. The type holds no logic: which Guids land in which list is decided wherever
 * the index is built.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;

namespace AlroRex.Dtos
{
    /// <summary>
    /// Nothing here keeps a Guid from appearing in several lists or more than once in one list, and
    /// nothing checks that the lists agree with each other.
    /// </summary>
    public class ProductFilterIndexDto
    {
        // Product IDs by category
        [JsonProperty("enabledProducts")]
        public List<Guid> EnabledProducts { get; set; } = new List<Guid>();

        [JsonProperty("pausedProducts")]
        public List<Guid> PausedProducts { get; set; } = new List<Guid>();

        [JsonProperty("disabledProducts")]
        public List<Guid> DisabledProducts { get; set; } = new List<Guid>();

        // Filter-specific product sets
        [JsonProperty("hasConfigurations", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> HasConfigurations { get; set; } = new List<Guid>();

        /// <summary>
        /// Lists marked NullValueHandling.Ignore are left out of the JSON entirely when set to
        /// null, while unmarked lists set to null are written as an explicit null.
        /// </summary>
        [JsonProperty("hasDependencies", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> HasDependencies { get; set; } = new List<Guid>();

        [JsonProperty("requiresManualDownload", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> RequiresManualDownload { get; set; } = new List<Guid>();

        [JsonProperty("mcpDefaultEnabled", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> McpDefaultEnabled { get; set; } = new List<Guid>();

        [JsonProperty("coexists", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> Coexists { get; set; } = new List<Guid>();

        [JsonProperty("inPublicCatalog", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> InPublicCatalog { get; set; } = new List<Guid>();

        [JsonProperty("isExpired", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> IsExpired { get; set; } = new List<Guid>();

        [JsonProperty("hasMissingCloudContent", NullValueHandling = NullValueHandling.Ignore)]
        public List<Guid> HasMissingCloudContent { get; set; } = new List<Guid>();

        /// <summary>
        /// Unlike the lists above it, this and the following lists carry no NullValueHandling
        /// setting, so a null value is written out instead of being omitted.
        /// </summary>
        [JsonProperty("msiProducts")]
        public List<Guid> MsiProducts { get; set; } = new List<Guid>();

        [JsonProperty("exeProducts")]
        public List<Guid> ExeProducts { get; set; } = new List<Guid>();

        [JsonProperty("mspProducts")]
        public List<Guid> MspProducts { get; set; } = new List<Guid>();

        [JsonProperty("updateOnlyProducts")]
        public List<Guid> UpdateOnlyProducts { get; set; } = new List<Guid>();

        [JsonProperty("installOnlyProducts")]
        public List<Guid> InstallOnlyProducts { get; set; } = new List<Guid>();

        [JsonProperty("updateAndInstallProducts")]
        public List<Guid> UpdateAndInstallProducts { get; set; } = new List<Guid>();

        [JsonProperty("systemContextProducts")]
        public List<Guid> SystemContextProducts { get; set; } = new List<Guid>();

        [JsonProperty("userContextProducts")]
        public List<Guid> UserContextProducts { get; set; } = new List<Guid>();

        // Products with custom names
        [JsonProperty("hasCustomName")]
        public List<Guid> HasCustomName { get; set; } = new List<Guid>();

        /// <summary>
        /// The JSON property names are fixed by the attributes, so renaming a C# property does not
        /// change the wire format, but changing a name string breaks readers that expect the old
        /// key.
        /// </summary>
        [JsonProperty("hasPreScript")]
        public List<Guid> HasPreScript { get; set; } = new List<Guid>();

        [JsonProperty("hasPostScript")]
        public List<Guid> HasPostScript { get; set; } = new List<Guid>();

        [JsonProperty("hasPredefinedScripts")]
        public List<Guid> HasPredefinedScripts { get; set; } = new List<Guid>();

        [JsonProperty("hasTransformFile")]
        public List<Guid> HasTransformFile { get; set; } = new List<Guid>();

        [JsonProperty("hasAdditionalArgs")]
        public List<Guid> HasAdditionalArgs { get; set; } = new List<Guid>();

        [JsonProperty("hasCategories")]
        public List<Guid> HasCategories { get; set; } = new List<Guid>();

        [JsonProperty("hasAssignments")]
        public List<Guid> HasAssignments { get; set; } = new List<Guid>();

        [JsonProperty("isPersonalized")]
        public List<Guid> IsPersonalized { get; set; } = new List<Guid>();

        [JsonProperty("isFeatured")]
        public List<Guid> IsFeatured { get; set; } = new List<Guid>();

        [JsonProperty("hasLoggingEnabled")]
        public List<Guid> HasLoggingEnabled { get; set; } = new List<Guid>();

        [JsonProperty("hasBlockingProcessPolicy")]
        public List<Guid> HasBlockingProcessPolicy { get; set; } = new List<Guid>();

        [JsonProperty("excludedFromAutoEnroll")]
        public List<Guid> ExcludedFromAutoEnroll { get; set; } = new List<Guid>();

        [JsonProperty("deletesShortcut")]
        public List<Guid> DeletesShortcut { get; set; } = new List<Guid>();

        [JsonProperty("disablesSelfUpdater")]
        public List<Guid> DisablesSelfUpdater { get; set; } = new List<Guid>();

        [JsonProperty("hasReturnCodes")]
        public List<Guid> HasReturnCodes { get; set; } = new List<Guid>();

        [JsonProperty("hasConfigMgrSecurityScopes")]
        public List<Guid> HasConfigMgrSecurityScopes { get; set; } = new List<Guid>();

        [JsonProperty("hasIntuneRoleScopeTags")]
        public List<Guid> HasIntuneRoleScopeTags { get; set; } = new List<Guid>();

        [JsonProperty("hasIntuneEsp")]
        public List<Guid> HasIntuneEsp { get; set; } = new List<Guid>();

        [JsonProperty("isMetadataOnly")]
        public List<Guid> IsMetadataOnly { get; set; } = new List<Guid>();

        // Products with a scheduled operation
        [JsonProperty("republishProducts")]
        public List<Guid> RepublishProducts { get; set; } = new List<Guid>();

        /// <summary>
        /// Every list here is a plain List&lt;Guid&gt;, so a reader that needs fast membership
        /// tests has to build its own set from it.
        /// </summary>
        [JsonProperty("publishNowProducts")]
        public List<Guid> PublishNowProducts { get; set; } = new List<Guid>();

        [JsonProperty("recreateDetectionProducts")]
        public List<Guid> RecreateDetectionProducts { get; set; } = new List<Guid>();

        [JsonProperty("wsusProducts")]
        public List<Guid> WsusProducts { get; set; } = new List<Guid>();

        [JsonProperty("configMgrProducts")]
        public List<Guid> ConfigMgrProducts { get; set; } = new List<Guid>();

        [JsonProperty("intuneAppProducts")]
        public List<Guid> IntuneAppProducts { get; set; } = new List<Guid>();

        [JsonProperty("intuneUpdateProducts")]
        public List<Guid> IntuneUpdateProducts { get; set; } = new List<Guid>();

        /// <summary>
        /// Total product count at index time.
        /// </summary>
        [JsonProperty("productCount")]
        public int ProductCount { get; set; }

        /// <summary>
        /// Unlike the lists, this map has no initializer, so it stays null unless assigned and is
        /// then left out of the JSON because of NullValueHandling.Ignore.
        /// </summary>
        [JsonProperty("productLanguages", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<Guid, string> ProductLanguages { get; set; }

        /// <summary>
        /// As a non-nullable Guid, this is always written to the JSON, holding the default Guid
        /// when never assigned.
        /// </summary>
        [JsonProperty("productFilterIndexId")]
        public Guid ProductFilterIndexId { get; set; }
    }
}
