/*
 * Holds the usage figures for one Intune tenant, keyed by its TenantID, as one entry of the tenant
 * list that PublisherUsage serializes. Every property maps to a lowercase JSON name and is left
 * out of the JSON while null. The inherited Prune sets to null each writable property not marked
 * MandatoryTelemetry, so afterwards only the tenant ID, friendly name, both device counts and the
 * inherited LastSync remain. PublisherUsage creates instances through ResolveTenant and fills them
 * with its SetTenant methods.
 */
using Newtonsoft.Json;
using System;

namespace TordeNia.Telemetry
{
    public class IntuneUsage : UsageData
    {
        /// <summary>
        /// The only public way to set the key, since the TenantID setter is internal; ResolveTenant
        /// matches entries on this value.
        /// </summary>
        public IntuneUsage(Guid tenantId)
        {
            TenantID = tenantId;
        }

        /// <summary>
        /// A Guid is never null, so the Ignore setting never drops this field from the JSON.
        /// </summary>
        [JsonProperty("tenantid", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public Guid TenantID { get; internal set; }

        [JsonProperty("tenantfriendlyname", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string TenantFriendlyName { get; set; }

        /// <summary>
        /// Not mandatory: Prune clears this field to null, as it does every field below without
        /// MandatoryTelemetry.
        /// </summary>
        [JsonProperty("errorintuneapps", NullValueHandling = NullValueHandling.Ignore)]
        public string ErrorIntuneApps { get; set; }

        [JsonProperty("errorintuneupdates", NullValueHandling = NullValueHandling.Ignore)]
        public string ErrorIntuneUpdates { get; set; }

        [JsonProperty("intuneapplicationpublishing", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IntuneApplicationPublishing { get; set; }

        [JsonProperty("intunecodesigning", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IntuneCodeSigning { get; set; }

        [JsonProperty("intunedevicecountactive", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public int? IntuneDeviceCountActive { get; set; }

        [JsonProperty("intunedevicecountraw", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public int? IntuneDeviceCountRaw { get; set; }

        [JsonProperty("intuneupdatepublishing", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IntuneUpdatePublishing { get; set; }

        [JsonProperty("productsenabledintuneapplications", NullValueHandling = NullValueHandling.Ignore)]
        public int? ProductsEnabledIntuneApplications { get; set; }

        [JsonProperty("customproductsenabledintuneapplications", NullValueHandling = NullValueHandling.Ignore)]
        public int? CustomProductsEnabledIntuneApplications { get; set; }

        [JsonProperty("productsenabledintuneupdates", NullValueHandling = NullValueHandling.Ignore)]
        public int? ProductsEnabledIntuneUpdates { get; set; }

        [JsonProperty("customproductsenabledintuneupdates", NullValueHandling = NullValueHandling.Ignore)]
        public int? CustomProductsEnabledIntuneUpdates { get; set; }
    }
}
