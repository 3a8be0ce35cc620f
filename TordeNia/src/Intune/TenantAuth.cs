/*
 * Holds the application id, credential and endpoint settings for one tenant connection and decides
 * whether they are complete. New instances start from placeholder defaults. HasDefaultValues and
 * HasUserEnteredData tell untouched settings from edited ones, InferFriendlyName derives a display
 * name from Authority, and IsProperlyConfigured combines placeholder checks, IsAllowedEndpoint and
 * the chosen credential mode into one verdict. UseCertificateAuth is the single mode switch, and
 * equality is by value across the base, certificate and secret fields.
 */
using LiteDB;
using Newtonsoft.Json;
using PelbeFen;
using System;
using evlaDex.Shared.Models;
using TordeNia.Configuration;
using TordeNia.Interfaces;
using TorriLor;

namespace TordeNia.Intune
{
    public class TenantAuth : Model<TenantAuth>
    {

        /// <summary>
        /// True only while ApplicationId and ApplicationSecret are empty and the four other strings
        /// still equal their DEFAULT_ constants exactly, case included; the certificate fields are
        /// not checked here.
        /// </summary>
        public bool HasDefaultValues
        {
            get
            {
                return string.IsNullOrEmpty(this.ApplicationId) && string.IsNullOrEmpty(this.ApplicationSecret) &&
                    string.Compare(TenantAuth.DEFAULT_AUTHORITY, this.Authority) == 0 &&
                    string.Compare(TenantAuth.DEFAULT_TENANT_FRIENDLY_NAME, this.FriendlyName) == 0 &&
                    string.Compare(TenantAuth.DEFAULT_AUTH_URL, this.AuthenticationUrl) == 0 &&
                    string.Compare(TenantAuth.DEFAULT_GRAPH_BASE_URL, this.GraphBaseUrl) == 0;
            }
        }

        public bool HasUserEnteredData
        {
            get
            {
                // Certificate settings are tested separately because HasDefaultValues ignores
                // them, so turning on certificate auth or entering a thumbprint or store name
                // counts as user data even when every other field is at its default.
                return HasDefaultValues == false 
                    || UseCertificateAuth == true
                    || string.IsNullOrEmpty(ApplicationCertificateThumbprint) == false
                    || string.IsNullOrEmpty(ApplicationCertificateStoreName) == false;
            }
        }

        /// <summary>
        /// Needs the certificate mode switched on and both the thumbprint and the store name
        /// present; either one alone is not enough.
        /// </summary>
        public bool CertificateConfigured
        {
            get { return UseCertificateAuth && string.IsNullOrEmpty(this.ApplicationCertificateThumbprint) == false && string.IsNullOrEmpty(this.ApplicationCertificateStoreName) == false; }
        }

        public bool UseCertificateAuth { get; set; }
        public bool UseSecretAuth { get { return UseCertificateAuth == false; } }
        public bool SecretConfigured
        {
            get
            {
                return UseSecretAuth && string.IsNullOrEmpty(ApplicationSecret) == false;
            }
        }

        /// <summary>
        /// Fills FriendlyName from the tenant segment of Authority, but only when FriendlyName is
        /// empty or still the placeholder, so a name the user typed is kept.
        /// </summary>
        public void InferFriendlyName()
        {
            if (!string.IsNullOrWhiteSpace(this.Authority))
            {
                if (string.IsNullOrEmpty(this.FriendlyName) || this.FriendlyName == DEFAULT_TENANT_FRIENDLY_NAME)
                {
                    // Skips the default or a placeholder authority, raw or URL-encoded, since it
                    // holds no real tenant name.
                    if (string.Compare(this.Authority, TenantAuth.DEFAULT_AUTHORITY, StringComparison.OrdinalIgnoreCase) == 0 || Authority.Contains("<EnterTenantDomainHere>") || Authority.Contains("%3CEnterTenantDomainHere%3E"))
                        return;
                    try
                    {
                        var uri = new Uri(this.Authority);
                        this.FriendlyName = Uri.UnescapeDataString(uri.AbsolutePath.Substring(1));
                        // The last .onmicrosoft.com, in any case, and everything after it is cut,
                        // so example.onmicrosoft.com becomes example; a name without that suffix
                        // is left whole, and one trailing slash is then removed.
                        var indexOfS = this.FriendlyName.LastIndexOf(".onmicrosoft.com", StringComparison.OrdinalIgnoreCase);
                        if (indexOfS != -1)
                        {
                            this.FriendlyName = this.FriendlyName.Substring(0, indexOfS);
                        }
                        if (this.FriendlyName.EndsWith("/"))
                        {
                            this.FriendlyName = this.FriendlyName.Substring(0, this.FriendlyName.Length - 1);
                        }

                    }
                    catch (Exception ex)
                    {
                        // When the Uri constructor throws on a relative or malformed Authority,
                        // FriendlyName is left unchanged and the error goes to the log hook if one
                        // is set.
                        ModelsLog.Exception?.Invoke($"Cannot infer a friendly name from {this.Authority}.", ex);
                    }
                }
            }
        }

        public bool IsSecretConfigured()
        {
            return UseSecretAuth && string.IsNullOrEmpty(this.ApplicationSecret) == false;
        }

        /// <summary>
        /// Returns true when all required settings have been configured by the user
        /// </summary>
        /// <returns></returns>
        public bool IsProperlyConfigured()
        {
            // An application id, a permitted Authority that is neither the default nor a
            // placeholder, and a real friendly name must all be present before credentials are
            // looked at.
            if (string.IsNullOrWhiteSpace(this.ApplicationId))
                return false;

            if (IsAllowedEndpoint(Authority) == false)
                return false;

            if (string.Compare(this.Authority, TenantAuth.DEFAULT_AUTHORITY, true) == 0)
                return false;

            if (Authority.Contains("<EnterTenantDomainHere>") || Authority.Contains("%3CEnterTenantDomainHere%3E"))
                return false;

            if (!this.IsFriendlyNameValid())
                return false;

            // A credential is required: certificate mode with thumbprint and store name, or secret
            // mode with a non-empty secret. Without one the result is false whatever the URLs
            // hold.
            if (this.CertificateConfigured || this.IsSecretConfigured())
            {
                if (IsAllowedEndpoint(AuthenticationUrl) == false)
                    return false;

                if (IsAllowedEndpoint(GraphBaseUrl) == false)
                    return false;

                return true;
            }

            return false;
        }

        /// <summary>
        /// Determines whether a service endpoint is allowed
        /// Local loopback endpoints are only allowed when enabled through configuration
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IsAllowedEndpoint(string value, bool? allowLocalEndpoints = null)
        {
            // Any value that passes IsHttpsUrl is accepted straight away, whatever the local
            // endpoint setting.
            if (value.IsHttpsUrl())
                return true;

            // An explicit argument overrides the global Enums.AllowLocalIntuneEndpoints setting;
            // when local endpoints are not allowed, every value failing IsHttpsUrl is refused.
            if ((allowLocalEndpoints ?? Enums.AllowLocalIntuneEndpoints) == false)
                return false;

            if (Uri.TryCreate(value, UriKind.Absolute, out Uri uri))
            {
                if (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
                    return uri.IsLoopback;
            }

            return false;
        }

        /// <summary>
        /// A friendly name fails when blank, equal to the placeholder in any case, or carrying the
        /// tenant-domain placeholder raw or URL-encoded.
        /// </summary>
        private bool IsFriendlyNameValid()
        {
            if (string.IsNullOrWhiteSpace(this.FriendlyName))
                return false;

            if (string.Compare(this.FriendlyName, DEFAULT_TENANT_FRIENDLY_NAME, StringComparison.OrdinalIgnoreCase) == 0)
                return false;

            if (this.FriendlyName.Contains("<EnterTenantDomainHere>"))
                return false;

            if (this.FriendlyName.Contains("%3CEnterTenantDomainHere%3E"))
                return false;

            return true;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;
            if (!(obj is TenantAuth))
                return false;
            return this == (TenantAuth)obj;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public static bool operator ==(TenantAuth first, TenantAuth second)
        {
            if (ReferenceEquals(first, second))//If both are null, or both are same instance, return true
                return true;

            if (ReferenceEquals(first, null) && ReferenceEquals(second, null))//If both are null, return true
                return true;

            if (ReferenceEquals(first, null) || ReferenceEquals(second, null))//Return false if one is null, but not both
                return false;

            // Equal only when all three groups match; strings in every group are compared
            // ordinally ignoring case, and two nulls compare as equal.
            return TenantAuth.AreBasePropertiesEqual(first, second) &&
                TenantAuth.AreCertificatePropertiesEqual(first, second) &&
                 TenantAuth.AreSecretPropertiesEqual(first, second);
        }

        private static bool AreBasePropertiesEqual(TenantAuth first, TenantAuth second)
        {
            return string.Compare(first.ApplicationId, second.ApplicationId, StringComparison.OrdinalIgnoreCase) == 0 &&
                string.Compare(first.AuthenticationUrl, second.AuthenticationUrl, StringComparison.OrdinalIgnoreCase) == 0 &&
                string.Compare(first.Authority, second.Authority, StringComparison.OrdinalIgnoreCase) == 0 &&
                string.Compare(first.FriendlyName, second.FriendlyName, StringComparison.OrdinalIgnoreCase) == 0 &&
                string.Compare(first.GraphBaseUrl, second.GraphBaseUrl, StringComparison.OrdinalIgnoreCase) == 0;
        }

        private static bool AreCertificatePropertiesEqual(TenantAuth first, TenantAuth second)
        {
            return first.UseCertificateAuth == second.UseCertificateAuth && 
                string.Compare(first.ApplicationCertificateStoreName, second.ApplicationCertificateStoreName, StringComparison.OrdinalIgnoreCase) == 0 &&
                string.Compare(first.ApplicationCertificateThumbprint, second.ApplicationCertificateThumbprint, StringComparison.OrdinalIgnoreCase) == 0;
        }

        private static bool AreSecretPropertiesEqual(TenantAuth first, TenantAuth second)
        {
            return first.UseSecretAuth == second.UseSecretAuth && string.Compare(first.ApplicationSecret, second.ApplicationSecret, StringComparison.OrdinalIgnoreCase) == 0;
        }

        public static bool operator !=(TenantAuth first, TenantAuth second)
        {
            return !(first == second);
        }

        /// <summary>
        /// A new instance starts with empty id, secret and certificate fields and placeholder URLs
        /// and name, so HasDefaultValues is true and IsProperlyConfigured is false until these are
        /// filled in.
        /// </summary>
        public string ApplicationId { get; set; } = string.Empty;
        public string ApplicationSecret { get; set; } = string.Empty;
        public string AuthenticationUrl { get; set; } = DEFAULT_AUTH_URL;
        public string Authority { get; set; } = DEFAULT_AUTHORITY;
        public string FriendlyName { get; set; } = DEFAULT_TENANT_FRIENDLY_NAME;
        public string GraphBaseUrl { get; set; } = DEFAULT_GRAPH_BASE_URL;
        public string ApplicationCertificateStoreName { get; set; } = string.Empty;
        public string ApplicationCertificateThumbprint { get; set; } = string.Empty;

        public const string DEFAULT_TENANT_FRIENDLY_NAME = "<To be completed>";
        public const string DEFAULT_GRAPH_BASE_URL = @"https://graph.microsoft.com/beta";
        public const string DEFAULT_AUTH_URL = @"https://graph.microsoft.com";
        public const string DEFAULT_AUTHORITY = @"https://login.microsoftonline.com/<EnterTenantDomainHere>";
    }
}
