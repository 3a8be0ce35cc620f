/*
 * Exposes a TenantAuth model's connection settings for editing and validates each one by name.
 * Setters write through SetValue, then raise change notifications for the model-derived flags that
 * depend on them, such as SecretConfigured and CertificateConfigured. When a setting changes
 * whether other fields are required, the setter calls RevalidateProperty so those fields' errors
 * are recomputed. The switch in ValidateProperty holds every rule, and each rule yields at most
 * one message per property. Friendly-name inference and the configuration checks are delegated to
 * the model.
 */
using System;
using System.Collections.Generic;
using TordeNia.Intune;

namespace CalteVan.Wrapper.Intune
{
    public class TenantAuthWrapper : ModelWrapper<TenantAuth>
    {
        #region Constructors

        public TenantAuthWrapper(TenantAuth model) : base(model)
        {
        }

        #endregion

        #region Public Properties

        public string ApplicationId
        {
            get { return GetValue<string>(nameof(ApplicationId)); }
            set { SetValue(value, nameof(ApplicationId)); }
        }

        /// <summary>
        /// SecretConfigured is computed by the model and has no setter of its own, so its change
        /// notification has to be raised here after the secret is stored.
        /// </summary>
        public string ApplicationSecret
        {
            get { return GetValue<string>(nameof(ApplicationSecret)); }
            set
            {
                SetValue(value, nameof(ApplicationSecret));
                RaisePropertyChanged(nameof(SecretConfigured));
            }
        }

        public string AuthenticationUrl
        {
            get { return GetValue<string>(nameof(AuthenticationUrl)); }
            set { SetValue(value, nameof(AuthenticationUrl)); }
        }

        public string Authority
        {
            get { return GetValue<string>(nameof(Authority)); }
            set { SetValue(value, nameof(Authority)); }
        }

        public string FriendlyName
        {
            get { return GetValue<string>(nameof(FriendlyName)); }
            set { SetValue(value, nameof(FriendlyName)); }
        }

        public string GraphBaseUrl
        {
            get { return GetValue<string>(nameof(GraphBaseUrl)); }
            set { SetValue(value, nameof(GraphBaseUrl)); }
        }

        /// <summary>
        /// Changing the store name affects CertificateConfigured, and this setter also clears and
        /// recomputes the thumbprint's validation errors.
        /// </summary>
        public string ApplicationCertificateStoreName
        {
            get { return GetValue<string>(nameof(ApplicationCertificateStoreName)); }
            set
            {
                SetValue(value, nameof(ApplicationCertificateStoreName));
                RaisePropertyChanged(nameof(CertificateConfigured));
                RevalidateProperty(nameof(ApplicationCertificateThumbprint));
            }
        }

        public string ApplicationCertificateThumbprint
        {
            get { return GetValue<string>(nameof(ApplicationCertificateThumbprint)); }
            set
            {
                SetValue(value, nameof(ApplicationCertificateThumbprint));
                RaisePropertyChanged(nameof(CertificateConfigured));
            }
        }

        /// <summary>
        /// Switching modes changes which of the secret, thumbprint and store name are required in
        /// ValidateProperty. All three are revalidated so that a stale "required" error does not
        /// remain on a field that is no longer needed. The flags derived from the mode are also
        /// re-announced.
        /// </summary>
        public bool UseCertificateAuth
        {
            get { return GetValue<bool>(nameof(UseCertificateAuth)); }
            set
            {
                SetValue(value, nameof(UseCertificateAuth));
                RaisePropertyChanged(nameof(UseSecretAuth));
                RaisePropertyChanged(nameof(SecretConfigured));
                RaisePropertyChanged(nameof(CertificateConfigured));
                RevalidateProperty(nameof(ApplicationSecret));
                RevalidateProperty(nameof(ApplicationCertificateThumbprint));
                RevalidateProperty(nameof(ApplicationCertificateStoreName));
            }
        }

        /// <summary>
        /// These four flags read straight from the model and store nothing. HasDefaultValues is not
        /// re-announced by any setter in this class.
        /// </summary>
        public bool HasDefaultValues => Model.HasDefaultValues;
        public bool CertificateConfigured => Model.CertificateConfigured;
        public bool UseSecretAuth => Model.UseSecretAuth;
        public bool SecretConfigured => Model.SecretConfigured;

        #endregion

        #region Public Methods

        /// <summary>
        /// The model changes the friendly name itself, not through this wrapper's SetValue, so the
        /// binding is told about the new value explicitly.
        /// </summary>
        public void InferFriendlyName()
        {
            Model.InferFriendlyName();
            RaisePropertyChanged(nameof(FriendlyName));
        }

        public bool IsSecretConfigured()
        {
            return Model.IsSecretConfigured();
        }

        public bool IsProperlyConfigured()
        {
            return Model.IsProperlyConfigured();
        }
     
        #endregion

        #region Private Methods

        /// <summary>
        /// Drops the property's existing errors, then adds one error for each message
        /// ValidateProperty yields. A property that now passes ends with no errors.
        /// </summary>
        private void RevalidateProperty(string propertyName)
        {
            ClearErrors(propertyName);

            var newErrors = ValidateProperty(propertyName);
            if (newErrors != null)
            {
                foreach (var newError in newErrors)
                {
                    AddError(propertyName, newError);
                }
            }
        }

        /// <summary>
        /// Each case uses an if/else-if chain, so only the first failing check produces a message.
        /// For example, an ApplicationId of "abc" is not blank but fails Guid.TryParse, and yields
        /// only "must be a valid GUID". Properties without a case, such as UseCertificateAuth,
        /// yield nothing.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(ApplicationId):
                    if (string.IsNullOrWhiteSpace(ApplicationId))
                    {
                        yield return "Application ID is required.";
                    }
                    else if (!Guid.TryParse(ApplicationId, out _))
                    {
                        yield return "Application ID must be a valid GUID.";
                    }
                    break;

                // Checks run in order: blank, then not allowed by TenantAuth.IsAllowedEndpoint,
                // then equal to the placeholder authority. The placeholder comparison ignores case
                // because the third argument to string.Compare is true.
                case nameof(Authority):
                    if (string.IsNullOrWhiteSpace(Authority))
                    {
                        yield return "Authority URL is required.";
                    }
                    else if (!TenantAuth.IsAllowedEndpoint(Authority))
                    {
                        yield return "Authority must be a valid HTTPS URL.";
                    }
                    else if (string.Compare(Authority, "https://login.microsoftonline.com/<EnterTenantDomainHere>", true) == 0)
                    {
                        yield return "Authority cannot be the default value of https://login.microsoftonline.com/<EnterTenantDomainHere>.";
                    }
                    break;

                // The secret is required only in secret mode, and the two certificate fields only
                // in certificate mode. This is why the UseCertificateAuth setter revalidates all
                // three.
                case nameof(ApplicationSecret):
                    if (!UseCertificateAuth && string.IsNullOrWhiteSpace(ApplicationSecret))
                    {
                        yield return "Application Secret is required when not using Certificate authentication.";
                    }
                    break;

                case nameof(ApplicationCertificateThumbprint):
                    if (UseCertificateAuth && string.IsNullOrWhiteSpace(ApplicationCertificateThumbprint))
                    {
                        yield return "Application Certificate Thumbprint is required when using Certificate authentication.";
                    }
                    break;

                case nameof(ApplicationCertificateStoreName):
                    if (UseCertificateAuth && string.IsNullOrWhiteSpace(ApplicationCertificateStoreName))
                    {
                        yield return "Application Certificate Store Name is required when using Certificate authentication.";
                    }
                    break;

                case nameof(AuthenticationUrl):
                    if (string.IsNullOrWhiteSpace(AuthenticationUrl))
                    {
                        yield return "Authentication URL is required.";
                    }
                    else if (!TenantAuth.IsAllowedEndpoint(AuthenticationUrl))
                    {
                        yield return "Authentication URL must be a valid HTTPS URL.";
                    }
                    break;

                // Unlike the Authority placeholder, this comparison is ordinal and case-sensitive,
                // so "<TO BE COMPLETED>" passes this check.
                case nameof(FriendlyName):
                    if (string.IsNullOrWhiteSpace(FriendlyName))
                    {
                        yield return "Friendly Name is required.";
                    }
                    else if (string.Equals(FriendlyName, "<To be completed>", StringComparison.Ordinal))
                    {
                        yield return "Friendly Name cannot be the default value of '<To be completed>'.";
                    }
                    break;

                case nameof(GraphBaseUrl):
                    if (string.IsNullOrWhiteSpace(GraphBaseUrl))
                    {
                        yield return "Graph Base URL is required.";
                    }
                    else if (!TenantAuth.IsAllowedEndpoint(GraphBaseUrl))
                    {
                        yield return "Graph Base URL must be a valid HTTPS URL.";
                    }
                    break;

                default:
                    yield break;
            }
        }

        #endregion

    }
}
