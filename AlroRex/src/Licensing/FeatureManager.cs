/*
 * Decides which product features a customer may use by combining the license's ID validity, active
 * state and subscription tier, and for some features a registry value read through the injected
 * provider. Each feature is a read-only boolean property evaluated anew on every read, including
 * any registry lookup, with no caching. Properties tagged with FeatureEnablementAttribute are also
 * reported by GetFeatureStatus, which finds them by reflection and pairs each token name with its
 * current value.
 */
using AlroRex.Licensing.Interfaces;
using TallaLin.Interfaces;
using PelbeFen;
using TordeNia.Licensing;
using VellaRix;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace AlroRex.Licensing
{
    public class FeatureManager : IFeatureManager
    {
        /// <summary>
        /// Read directly by every property except AllowLimitedTelemetry; each read checks its
        /// current field values.
        /// </summary>
        private readonly License _customerLicense;
        private readonly bool _previewFeatures = false;
        /// <summary>
        /// Consulted only through HasRegistryValue, for features that also need a local registry
        /// value besides the license check.
        /// </summary>
        private readonly IRegistry _registryProvider;

        public FeatureManager(License customerLicense, IRegistry registryProvider, bool isPreviewFeatureEnabled = false)
        {
            _customerLicense = customerLicense;
            _previewFeatures = isPreviewFeatureEnabled;
            _registryProvider = registryProvider;
        }

        /// <summary>
        /// Narrowest license gate: only a valid, active Enterprise_Plus license qualifies; the
        /// downgraded Enterprise tiers do not.
        /// </summary>
        public bool AllowAdvancedInsights => _customerLicense.HasValidID
                && _customerLicense.IsActive
                && _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus;

        /// <summary>
        /// Valid, active licenses on Flex, Enterprise_Plus, either downgraded Enterprise tier or
        /// WorkingTogether qualify; this same five-tier set recurs in several properties below, so
        /// a tier change has to be repeated in each of them.
        /// </summary>
        public bool AllowCustomProducts => _customerLicense.HasValidID && _customerLicense.IsActive &&
            (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether);

        /// <summary>
        /// Needs the five-tier license check plus a non-empty ConfigMgrDuplicateCleanup registry
        /// value; &amp;&amp; short-circuits, so the registry is read only once the ID and active
        /// checks pass, before the tier test.
        /// </summary>
        [FeatureEnablement("ConfigMgrDuplicateCleanup")]
        public bool AllowDuplicateCleanup => _customerLicense.HasValidID &&
            _customerLicense.IsActive && HasRegistryValue("ConfigMgrDuplicateCleanup") &&
            (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex ||
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus || 
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded ||
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded ||
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether);

        /// <summary>
        /// Same five-tier rule as AllowCustomProducts, but tagged, so GetFeatureStatus reports it
        /// under the lower-cased token intuneadr.
        /// </summary>
        [FeatureEnablement("IntuneADR")]
        public bool AllowIntuneADR => _customerLicense.HasValidID &&
                _customerLicense.IsActive &&
                (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether);

        /// <summary>
        /// Identical condition to AllowIntuneADR, but without the attribute, so GetFeatureStatus
        /// leaves it out.
        /// </summary>
        public bool AllowIntuneFilters => _customerLicense.HasValidID &&
                  _customerLicense.IsActive &&
                  (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether);

        /// <summary>
        /// Because &amp;&amp; binds tighter than ||, the IntuneMultitenancy registry value is
        /// required only for Flex and Enterprise_Plus, while the two downgraded tiers qualify
        /// without it and WorkingTogether is not accepted. Example: a valid, active
        /// EnterpriseDowngraded license is allowed even when the registry value is missing.
        /// </summary>
        [FeatureEnablement("IntuneMultitenancy")]
        public bool AllowIntuneMultitenancy => _customerLicense.HasValidID &&
                  _customerLicense.IsActive &&
                  ((_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus) && HasRegistryValue("IntuneMultitenancy") ||
                  (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded)
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded);

        /// <summary>
        /// Depends on the registry value alone, so it can be true whatever the license says.
        /// </summary>
        [FeatureEnablement("LimitedTelemetry")]
        public bool AllowLimitedTelemetry => HasRegistryValue("LimitedTelemetry");

        [FeatureEnablement("AllowMigration")]
        public bool AllowMigration => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus) || (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex);

        /// <summary>
        /// Has no token name, so GetFeatureStatus reports it as allowintunepublishing. A
        /// TrialCatalog license passes without the ID and active checks; otherwise plain Enterprise
        /// is accepted along with the usual five tiers.
        /// </summary>
        [FeatureEnablement]
        public bool AllowIntunePublishing => (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.TrialCatalog) || 
            (_customerLicense.HasValidID && _customerLicense.IsActive &&
                (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
                || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether));
        /// <summary>
        /// Accepts Flex, Professional and the two downgraded tiers; unlike most sibling properties,
        /// Enterprise_Plus and WorkingTogether are not in this list.
        /// </summary>
        public bool AllowPatchInsights => _customerLicense.HasValidID && _customerLicense.IsActive && 
            (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex || 
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Professional || 
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded || 
            _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded);

        /// <summary>
        /// Five-tier rule, reported under the token pausepublishing.
        /// </summary>
        [FeatureEnablement("PausePublishing")]
        public bool AllowPausePublishing => _customerLicense.HasValidID && _customerLicense.IsActive &&
                  (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
                  || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether);

        /// <summary>
        /// Trial licenses pass unconditionally as in AllowIntunePublishing, but plain Enterprise is
        /// not among the paid tiers here.
        /// </summary>
        [FeatureEnablement]
        public bool AllowSccmPublishing => (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.TrialCatalog) || 
            (_customerLicense.HasValidID && _customerLicense.IsActive &&
            (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus  
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether));

        /// <summary>
        /// Five-tier rule with no attribute, so GetFeatureStatus does not list it.
        /// </summary>
        public bool AllowWebhookScoping => _customerLicense.HasValidID && _customerLicense.IsActive &&
            (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether);

        /// <summary>
        /// Same shape as AllowSccmPublishing, with Professional also accepted.
        /// </summary>
        [FeatureEnablement]
        public bool AllowWsusPublishing => (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.TrialCatalog) || 
            (_customerLicense.HasValidID && _customerLicense.IsActive &&
            (_customerLicense.SubscriptionLevel == Enums.FeatureLevel.Professional
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Flex
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.Enterprise_Plus
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterpriseDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.EnterprisePlusDowngraded
            || _customerLicense.SubscriptionLevel == Enums.FeatureLevel.WorkingTogether));

        /// <summary>
        /// Gets a list of features and their enabled/disabled status
        /// </summary>
        /// <returns>A list of tuples containing the feature and whether they are enabled</returns>
        public IEnumerable<Tuple<string, bool>> GetFeatureStatus()
        {
            // Collected results; this list is returned even when the scan stops early, so callers
            // may receive a partial list.
            var properties = new List<Tuple<string, bool>>();

            // Scan all FeatureEnablementAttribute
            try
            {
                // Only public instance properties are scanned, and reflection does not guarantee
                // they come back in declaration order.
                foreach (var p in GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public))
                {
                    // AllowMultiple is false, so at most one attribute can be found per property.
                    Attribute attr = Attribute.GetCustomAttribute(p, typeof(FeatureEnablementAttribute));

                    if (attr != null)
                    {
                        string token = (attr as FeatureEnablementAttribute).TokenName;
                        // The cast assumes every tagged property is a bool; any other type throws
                        // InvalidCastException, which ends the whole loop through the catch below.
                        bool isEnabled = (bool)p.GetValue(this);

                        // An empty token falls back to the lower-cased property name, e.g.
                        // AllowSccmPublishing becomes allowsccmpublishing; explicit tokens were
                        // already lower-cased by the attribute.
                        properties.Add(
                            new Tuple<string, bool>(string.IsNullOrWhiteSpace(token) ? p.Name.ToLower() : token, isEnabled));
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from a property getter lands here; it is logged and the remaining
                // properties are skipped rather than rethrown.
                Logger.WriteException("while listing FeatureEnablementAttribute", ex, Logger.Severity.Errors, "");
            }

            return properties;
        }

        /// <summary>
        /// A value counts as present when the provider returns any non-empty string, so even the
        /// text 0 enables a feature; null, empty text or an exception from the provider all give
        /// false.
        /// </summary>
        private bool HasRegistryValue(string valueName)
        {
            try
            {
                return !string.IsNullOrEmpty(_registryProvider.GetRegistryValue(valueName));
            }
            catch(Exception)
            { }

            return false;
        }
    }
}
