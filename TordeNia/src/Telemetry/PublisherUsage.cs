/*
 * Collects one publisher usage report: system-wide fields on this object, one IntuneUsage per
 * tenant and one ConfigMgrUsage per site support ID, plus feature flags and lists of product
 * selections, schedules and sync history. Callers fill tenant and site entries through the
 * SetTenant and SetConfigMgr methods, which go through ResolveTenant or ResolveConfigMgrSite to
 * find or add the entry for a key, so no entry has to be created first. Prune reduces this object
 * to its mandatory fields, calls Prune on every tenant and site entry and turns empty lists into
 * null so the JSON omits them. ResetProperties zeroes the resettable counters, resets every entry
 * and gives the product, schedule and history lists fresh empty instances.
 */
using Newtonsoft.Json;
using PelbeFen;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.Telemetry
{
    // NOTE: NEW PROPERTIES SHOULD BE INITIALIZED AS NULL! (ie. Properties that can't start with a false value)
    public class PublisherUsage : UsageData
    {
        /// <summary>
        /// Maps a feature name to its enabled flag; Prune sets the dictionary to null and, of the
        /// methods here, only SetFeatureEnablement recreates it.
        /// </summary>
        [JsonProperty("featuresinprogress", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<string, bool> FeaturesInProgress { get; set; } = new Dictionary<string, bool>();

        /// <summary>
        /// Mandatory, so Prune keeps the list itself, prunes each entry and nulls the list only
        /// when it has no entries; ResolveTenant recreates it when null.
        /// </summary>
        [JsonProperty("intuneusagedata", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public List<IntuneUsage> IntuneUsageData { get; set; } = new List<IntuneUsage>();

        /// <summary>
        /// Same rules as the tenant list, with ResolveConfigMgrSite recreating it when null.
        /// </summary>
        [JsonProperty("configmgrusagedata", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public List<ConfigMgrUsage> ConfigMgrUsageData { get; set; } = new List<ConfigMgrUsage>();

        /// <summary>
        /// Not mandatory: base.Prune nulls this list and the two below, and ResetProperties gives
        /// each a new empty list.
        /// </summary>
        [JsonProperty("productSelections", NullValueHandling = NullValueHandling.Ignore)]
        public List<ProductSelection> ProductSelections { get; set; } = new List<ProductSelection>();

        [JsonProperty("syncschedules", NullValueHandling = NullValueHandling.Ignore)]
        public List<ScheduleUsage> SyncSchedules { get; set; } = new List<ScheduleUsage>();

        [JsonProperty("synchistory", NullValueHandling = NullValueHandling.Ignore)]
        public List<SyncHistoryUsage> SyncHistory { get; set; } = new List<SyncHistoryUsage>();

        /// <summary>
        /// Cleared to null by Prune and not recreated by ResetProperties.
        /// </summary>
        [JsonProperty("additionalproperties", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<string, string> AdditionalProperties { get; set; } = new Dictionary<string, string>();

        #region Mandatory Parameters
        /// <summary>
        /// Fields in this region keep their values through Prune; being nullable, they stay out of
        /// the JSON until something sets them.
        /// </summary>
        [JsonProperty("applicationsenabled", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public bool? ApplicationsEnabled { get; set; }

        [JsonProperty("intuneenabled", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public bool? IntuneEnabled { get; set; }

        [JsonProperty("wsusbuild", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string WsusBuild { get; set; }

        [JsonProperty("versionreported", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string VersionReported { get; set; }

        [JsonProperty("sccmbuild", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string SccmBuild { get; set; }

        [JsonProperty("sccmconsolebuild", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string SccmConsoleBuild { get; set; }

        [JsonProperty("nextsync", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public DateTime? NextSync { get; set; }

        [JsonProperty("cloudattached", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public bool? CloudAttached { get; set; }

        [JsonProperty("configapistarted", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public bool? ConfigApiStarted { get; set; }

        [JsonProperty("configapiaccessible", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public bool? ConfigApiAccessible { get; set; }

        [JsonProperty("certvalidationerrors", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string CertValidationErrors { get; set; }

        [JsonProperty("certpinningerror", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string CertPinningError { get; set; }

        [JsonProperty("signaturevalidationerror", NullValueHandling = NullValueHandling.Ignore)]
        [MandatoryTelemetry]
        public string SignatureValidationError { get; set; }
        #endregion

        #region Basic System Properties
        /// <summary>
        /// Nullable and not mandatory, like every field in this region: null until set and cleared
        /// to null again by Prune.
        /// </summary>
        [JsonProperty("autoupdate", NullValueHandling = NullValueHandling.Ignore)]
        public bool? AutoUpdate { get; set; }

        [JsonProperty("previewbuild", NullValueHandling = NullValueHandling.Ignore)]
        public bool? PreviewBuild { get; set; }

        [JsonProperty("proxyenabled", NullValueHandling = NullValueHandling.Ignore)]
        public bool? ProxyEnabled { get; set; }

        [JsonProperty("smtpalertenabled", NullValueHandling = NullValueHandling.Ignore)]
        public bool? SmtpAlertEnabled { get; set; }

        [JsonProperty("teamswebhookenabled", NullValueHandling = NullValueHandling.Ignore)]
        public bool? TeamsWebhookEnabled { get; set; }

        [JsonProperty("intuneadr", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IntuneAdr { get; set; }

        [JsonProperty("dotnetframeworkversion", NullValueHandling = NullValueHandling.Ignore)]
        public int? DotNetFrameworkVersion { get; set; }
        #endregion

        #region Application/Update Publishing Information
        [JsonProperty("productsenabledsccm", NullValueHandling = NullValueHandling.Ignore)]
        public int? ProductsEnabledSccm { get; set; }

        [JsonProperty("customproductsenabledsccm", NullValueHandling = NullValueHandling.Ignore)]
        public int? CustomProductsEnabledSccm { get; set; }

        [JsonProperty("productsenabledupdates", NullValueHandling = NullValueHandling.Ignore)]
        public int? ProductsEnabledUpdates { get; set; }

        /// <summary>
        /// Zeroed by ResetProperties. As an int it is never null, so the Ignore setting never drops
        /// it, and Prune's null assignment through reflection leaves it at 0, which is still
        /// written.
        /// </summary>
        [JsonProperty("publishedapplications", NullValueHandling = NullValueHandling.Ignore)]
        [ResettableTelemetry]
        public int PublishedApplications { get; set; }

        [JsonProperty("publishedupdates", NullValueHandling = NullValueHandling.Ignore)]
        [ResettableTelemetry]
        public int PublishedUpdates { get; set; }

        [JsonProperty("publishedcves", NullValueHandling = NullValueHandling.Ignore)]
        [ResettableTelemetry]
        public int PublishedCves { get; set; }
        #endregion

        #region Synchronization information
        [JsonProperty("wsusdatabasetype", NullValueHandling = NullValueHandling.Ignore)]
        public Enums.WsusDatabaseType? WsusDatabaseType { get; set; }

        /// <summary>
        /// Resettable counter with the same Prune and reset behaviour as PublishedApplications.
        /// </summary>
        [JsonProperty("wsusupdatesdeleteddb", NullValueHandling = NullValueHandling.Ignore)]
        [ResettableTelemetry]
        public int WsusUpdatesDeletedDb { get; set; }

        [JsonProperty("wsusupdatesfoldersdeleted", NullValueHandling = NullValueHandling.Ignore)]
        [ResettableTelemetry]
        public int WsusUpdatesFoldersDeleted { get; set; }

        /// <summary>
        /// Declared long so large totals fit; ResetProperties sets it to 0 through
        /// Activator.CreateInstance(typeof(long)).
        /// </summary>
        [JsonProperty("wsusupdatesfoldersdeletedsize", NullValueHandling = NullValueHandling.Ignore)]
        [ResettableTelemetry]
        public long WsusUpdatesFoldersDeletedSize { get; set; }

        [JsonProperty("projectedupdatedate", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? ProjectedUpdateDate { get; set; }
        #endregion

        [JsonProperty("syncschedule", NullValueHandling = NullValueHandling.Ignore)]
        public Enums.SyncScheduleType? SyncSchedule { get; set; }

        [JsonProperty("errorsccmapps", NullValueHandling = NullValueHandling.Ignore)]
        public string ErrorSccmApps { get; set; }

        [JsonProperty("errorwsusupdates", NullValueHandling = NullValueHandling.Ignore)]
        public string ErrorWsusUpdates { get; set; }

        [JsonProperty("configmgrsourceinvalid", NullValueHandling = NullValueHandling.Ignore)]
        public bool? ConfigmgrSourceInvalid { get; set; }

        /// <summary>
        /// Kept out of the JSON; within this class only the constructor sets it, and having a
        /// setter and no MandatoryTelemetry, it is set to null by base.Prune as well.
        /// </summary>
        [JsonIgnore]
        public string CustomerId { get; set; }

        public PublisherUsage(string customerId) { CustomerId = customerId; }

        /// <summary>
        /// Runs base.Prune first, then prunes the entries, then checks emptiness, so a list counts
        /// as empty only by its entry count; with two tenants both are cut to their mandatory
        /// fields and the list of two stays, with none the list becomes null and the JSON has no
        /// intuneusagedata key.
        /// </summary>
        public override void Prune()
        {
            base.Prune();

            // The null-conditional calls cover a list already set to null by an earlier Prune.
            IntuneUsageData?.ForEach(i => i.Prune());
            ConfigMgrUsageData?.ForEach(c => c.Prune());

            // A null list is dropped by NullValueHandling.Ignore, whereas an empty list would be
            // written as an empty JSON array.
            if (IntuneUsageData?.Count == 0) { IntuneUsageData = null; }
            if (ConfigMgrUsageData?.Count == 0) { ConfigMgrUsageData = null; }
            if (ProductSelections?.Count == 0) { ProductSelections = null; }
            if (SyncSchedules?.Count == 0) { SyncSchedules = null; }
            if (SyncHistory?.Count == 0) { SyncHistory = null; }
            if (AdditionalProperties?.Count == 0) { AdditionalProperties = null; }
        }

        /// <summary>
        /// base.ResetProperties zeroes the six ResettableTelemetry counters declared here; nothing
        /// else on this object is touched by it.
        /// </summary>
        public override void ResetProperties()
        {
            base.ResetProperties();

            // Entries stay in their lists and only their resettable fields change; a list nulled
            // by Prune stays null until ResolveTenant or ResolveConfigMgrSite recreates it.
            IntuneUsageData?.ForEach(i => i.ResetProperties());
            ConfigMgrUsageData?.ForEach(c => c.ResetProperties());
            // New lists replace both the null ones left by Prune and filled ones, so items from
            // the previous report are dropped.
            ProductSelections = new List<ProductSelection>();
            SyncSchedules = new List<ScheduleUsage>();
            SyncHistory = new List<SyncHistoryUsage>();
        }

        /// <summary>
        /// Adds or overwrites one flag: calling it with A and true, then A and false, leaves one
        /// key A mapped to false; null, empty or whitespace names are ignored without error.
        /// </summary>
        public void SetFeatureEnablement(string featureName, bool enabled)
        {
            if (string.IsNullOrWhiteSpace(featureName))
                return;

            // Recreates the dictionary after Prune has set it to null.
            if (FeaturesInProgress == null)
            {
                FeaturesInProgress = new Dictionary<string, bool>();
            }
            FeaturesInProgress[featureName] = enabled;
        }

        /// <summary>
        /// Each SetTenant method finds or adds the IntuneUsage for tenantId and sets one field; the
        /// first call for a new tenant adds an entry holding only that field, the ID and a LastSync
        /// of its creation time.
        /// </summary>
        public void SetTenantErrorIntuneApps(Guid tenantId, string value) => ResolveTenant(tenantId).ErrorIntuneApps = value;
        public void SetTenantErrorIntuneUpdates(Guid tenantId, string value) => ResolveTenant(tenantId).ErrorIntuneUpdates = value;
        public void SetTenantFriendlyName(Guid tenantId, string value) => ResolveTenant(tenantId).TenantFriendlyName = value;
        public void SetTenantIntuneApplicationPublishing(Guid tenantId, bool value) => ResolveTenant(tenantId).IntuneApplicationPublishing = value;
        public void SetTenantIntuneCodeSigning(Guid tenantId, bool value) => ResolveTenant(tenantId).IntuneCodeSigning = value;
        public void SetTenantIntuneDeviceCountActive(Guid tenantId, int value) => ResolveTenant(tenantId).IntuneDeviceCountActive = value;
        public void SetTenantIntuneDeviceCountRaw(Guid tenantId, int value) => ResolveTenant(tenantId).IntuneDeviceCountRaw = value;
        public void SetTenantIntuneUpdatePublishing(Guid tenantId, bool value) => ResolveTenant(tenantId).IntuneUpdatePublishing = value;
        /// <summary>
        /// Stores the time the caller passes, whereas SetConfigMgrLastSync stamps DateTime.UtcNow
        /// at the moment of the call.
        /// </summary>
        public void SetTenantLastSync(Guid tenantId, DateTime value) => ResolveTenant(tenantId).LastSync = value;
        public void SetTenantProductsEnabledIntuneApplications(Guid tenantId, int value) => ResolveTenant(tenantId).ProductsEnabledIntuneApplications = value;
        public void SetTenantCustomProductsEnabledIntuneApplications(Guid tenantId, int value) => ResolveTenant(tenantId).CustomProductsEnabledIntuneApplications = value;
        public void SetTenantProductsEnabledIntuneUpdates(Guid tenantId, int value) => ResolveTenant(tenantId).ProductsEnabledIntuneUpdates = value;
        public void SetTenantCustomProductsEnabledIntuneUpdates(Guid tenantId, int value) => ResolveTenant(tenantId).CustomProductsEnabledIntuneUpdates = value;

        /// <summary>
        /// Each SetConfigMgr method follows the same find-or-add pattern, keyed by supportId
        /// through ResolveConfigMgrSite.
        /// </summary>
        public void SetConfigMgrApplicationsEnabled(string supportId, bool value) => ResolveConfigMgrSite(supportId).ApplicationsEnabled = value;
        public void SetConfigMgrBuild(string supportId, string build) => ResolveConfigMgrSite(supportId).SccmBuild = build;
        public void SetConfigMgrCallWsusCleanup(string supportId, bool value) => ResolveConfigMgrSite(supportId).SccmcAllWsusCleanup = value;
        public void SetConfigMgrCallWsusDeleteObseleteUpdates(string supportId, bool value) => ResolveConfigMgrSite(supportId).SccmcAllWsusDeleteObseleteUpdates = value;
        public void SetConfigMgrCallWsusIndexing(string supportId, bool value) => ResolveConfigMgrSite(supportId).SccmcAllWsusIndexing = value;
        public void SetConfigMgrConsoleBuild(string supportId, string value) => ResolveConfigMgrSite(supportId).SccmConsoleBuild = value;
        public void SetConfigMgrDeviceCountActive(string supportId, int value) => ResolveConfigMgrSite(supportId).ConfigMgrDeviceCountActive = value;
        public void SetConfigMgrDeviceCountRaw(string supportId, int value) => ResolveConfigMgrSite(supportId).ConfigMgrDeviceCountRaw = value;
        public void SetConfigMgrErrorSccmApps(string supportId, string value) => ResolveConfigMgrSite(supportId).ErrorSccmApps = value;
        public void SetConfigMgrLastSync(string supportId) => ResolveConfigMgrSite(supportId).LastSync = DateTime.UtcNow;
        public void SetConfigMgrProductsEnabledSccm(string supportId, int value) => ResolveConfigMgrSite(supportId).ProductsEnabledSccm = value;
        public void SetConfigMgrCustomProductsEnabledSccm(string supportId, int value) => ResolveConfigMgrSite(supportId).CustomProductsEnabledSccm = value;
        public void SetConfigMgrSourceInvalid(string supportId, bool value) => ResolveConfigMgrSite(supportId).ConfigmgrSourceInvalid = value;

        public void SetSupCertificateManagement(string supportId, int value) => ResolveConfigMgrSite(supportId).SupCertificateManagement = value;

        /// <summary>
        /// Returns the first entry whose SupportId equals supportId and adds a new ConfigMgrUsage
        /// when none matches, so calls for A, B and then A leave two entries, the second A call
        /// updating the first entry.
        /// </summary>
        private ConfigMgrUsage ResolveConfigMgrSite(string supportId)
        {
            // Covers the list having been set to null by Prune when it was empty.
            if (ConfigMgrUsageData == null)
            {
                ConfigMgrUsageData = new List<ConfigMgrUsage>();
            }
            // If the list ever holds two entries with the same ID, the first one is returned and
            // updated.
            ConfigMgrUsage replacementUsage = ConfigMgrUsageData.FirstOrDefault(t => t.SupportId == supportId);
            if (replacementUsage == null)
            {
                replacementUsage = new ConfigMgrUsage(supportId);
                ConfigMgrUsageData.Add(replacementUsage);
            }

            return replacementUsage;
        }

        /// <summary>
        /// Same find-or-add as ResolveConfigMgrSite, matching on TenantID by Guid equality; a new
        /// entry gets its ID through the IntuneUsage constructor.
        /// </summary>
        private IntuneUsage ResolveTenant(Guid tenantId)
        {
            if (IntuneUsageData == null)
            {
                IntuneUsageData = new List<IntuneUsage>();
            }
            IntuneUsage replacementUsage = IntuneUsageData.FirstOrDefault(t => t.TenantID == tenantId);
            if (replacementUsage == null)
            {
                replacementUsage = new IntuneUsage(tenantId);
                IntuneUsageData.Add(replacementUsage);
            }

            return replacementUsage;
        }
    }
}
