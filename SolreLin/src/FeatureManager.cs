/*
 * Decides which product features are available, mostly from a License object and in two cases from
 * a registry value read through the injected IRegistry. Most flags need a valid ID, an active
 * license and one of a set of subscription levels. Each property is recomputed on every read, so
 * it follows the current License state and registry contents rather than a cached value.
 * GetFeatureStatus uses reflection to find the properties marked with FeatureEnablement, evaluates
 * each one and reports it under its token name, so adding the attribute to a new bool property is
 * enough to list it.
 */
using TallaLin.Interfaces;
using VellaRix;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace SolreLin
{
    public class FeatureManager : IFeatureManager
    {
        #region Private Fields

        /// <summary>
        /// Every property reads this on each access, so a null license makes them throw
        /// NullReferenceException.
        /// </summary>
        private readonly License _customerLicense;
        /// <summary>
        /// Queried only through HasRegistryValue.
        /// </summary>
        private readonly IRegistry _registryProvider;
        private readonly bool _previewFeatures;

        #endregion Private Fields

        #region Public Constructors

        public FeatureManager(License customerLicense, IRegistry registryProvider, bool isPreviewFeatureEnabled = false)
        {
            _customerLicense = customerLicense;
            _previewFeatures = isPreviewFeatureEnabled;

            _registryProvider = registryProvider;
        }

        #endregion Public Constructors

        #region Public Properties

        /// <summary>
        /// The only check satisfied by just one level, Enterprise.
        /// </summary>
        public bool AllowAdvancedInsights => _customerLicense.HasValidID && _customerLicense.IsActive && _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise;

        /// <summary>
        /// Accepts the same five levels as AllowIntuneADR, AllowIntuneFilters, AllowPausePublishing
        /// and AllowWebhookScoping. AutoUpdate, PublishingProfessional and PublishingEnterprise do
        /// not qualify.
        /// </summary>
        public bool AllowCustomProducts => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing);

        /// <summary>
        /// GetFeatureStatus reports this one as IntuneADR rather than under its property name.
        /// </summary>
        [FeatureEnablement("IntuneADR")]
        public bool AllowIntuneADR => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy);

        /// <summary>
        /// Has no FeatureEnablement attribute, so GetFeatureStatus does not list it.
        /// </summary>
        public bool AllowIntuneFilters => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy);

        [FeatureEnablement("IntuneMultitenancy")]
        public bool AllowIntuneMultitenancy
        {
            get
            {
                // A license that is invalid or inactive returns false before any level or registry
                // check.
                if (_customerLicense.HasValidID && _customerLicense.IsActive)
                {
                    // Professional and Enterprise also need a non-empty IntuneMultitenancy
                    // registry value, while WebhookScoping and IntunePublishing qualify on level
                    // alone. The IntuneMultitenancy level is in neither group, so it yields false
                    // here. Because of short-circuiting, the registry is read only for the first
                    // two levels.
                    if (((_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise) && HasRegistryValue("IntuneMultitenancy")) ||
                    _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing)
                        return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Has no token name, so it is reported as allowintunepublishing. PublishingProfessional is
        /// tested before HasValidID and IsActive, so the parameterless trial License, whose
        /// HasValidID and IsActive stay false, still passes.
        /// </summary>
        [FeatureEnablement]
        public bool AllowIntunePublishing => _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.PublishingProfessional ||
            (_customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.PublishingEnterprise || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy));


        /// <summary>
        /// Depends only on the registry value being non-empty; the license is not consulted at all.
        /// </summary>
        [FeatureEnablement("LimitedTelemetry")]
        public bool AllowLimitedTelemetry => HasRegistryValue("LimitedTelemetry");

        /// <summary>
        /// Unlike most checks here, this one includes AutoUpdate and excludes Enterprise and
        /// IntuneMultitenancy.
        /// </summary>
        public bool AllowPatchInsights => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.AutoUpdate
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing);

        [FeatureEnablement("PausePublishing")]
        public bool AllowPausePublishing => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy);

        /// <summary>
        /// Has the same shape as AllowIntunePublishing without PublishingEnterprise, and
        /// PublishingProfessional bypasses the validity and activity checks.
        /// </summary>
        [FeatureEnablement]
        public bool AllowSccmPublishing => _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.PublishingProfessional ||
            (_customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy));

        public bool AllowWebhookScoping => _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy);

        /// <summary>
        /// AutoUpdate qualifies here in addition to the levels AllowSccmPublishing accepts.
        /// </summary>
        [FeatureEnablement]
        public bool AllowWsusPublishing => _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.PublishingProfessional ||
            (_customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.AutoUpdate ||
            _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Professional || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.Enterprise
            || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.WebhookScoping || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntunePublishing || _customerLicense.SubscriptionLevel == PelbeFen.Enums.FeatureLevel.IntuneMultitenancy));

        #endregion Public Properties

        #region Private Methods

        /// <summary>
        /// A null or empty value and any exception are treated alike, so a missing value, an
        /// unreadable registry or a null provider all read as disabled.
        /// </summary>
        private bool HasRegistryValue(string valueName)
        {
            try
            {
                return !string.IsNullOrEmpty(_registryProvider.GetRegistryValue(valueName));
            }
            catch (Exception) { }
            return false;
        }

        #endregion Private Methods

        #region Public Methods

        public IEnumerable<Tuple<string, bool>> GetFeatureStatus()
        {
            List<Tuple<string, bool>> enablement = new List<Tuple<string, bool>>();
            try
            {
                // GetType returns the runtime type, so attributed public properties of a derived
                // class are included too. Reflection does not guarantee property order, so callers
                // should not rely on the position of an entry.
                foreach (var prop in GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public))
                {
                    var attribute = Attribute.GetCustomAttribute(prop, typeof(FeatureEnablementAttribute));
                    if (attribute != null)
                    {
                        // A blank token name falls back to the lowercased property name, so
                        // AllowSccmPublishing becomes allowsccmpublishing; a named token such as
                        // IntuneADR is used exactly as written.
                        var tokenname = (attribute as FeatureEnablementAttribute).TokenName;
                        // The unboxing cast expects every attributed property to be bool; any
                        // other type throws InvalidCastException, which ends the loop.
                        var featureEnabled = (bool)prop.GetValue(this);
                        enablement.Add(new Tuple<string, bool>(string.IsNullOrWhiteSpace(tokenname) ? prop.Name.ToLower() : tokenname, featureEnabled));
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("while listing FeatureEnablementAttribute", e, Logger.Severity.Errors);
            }
            // After a failure this holds only the entries added before the exception; it is never
            // null.
            return enablement;
        }

        #endregion Public Methods
    }
}
