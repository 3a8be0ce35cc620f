using Microsoft.Identity.Client;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;

namespace AlroRex.Notifications
{
    /// <summary>
    /// Helper class to detect Azure cloud environment from OAuth authority URL.
    /// Used to determine the national cloud (US Gov, China, etc.) from the configured tenant ID or authority.
    /// </summary>
    public static class OAuthAuthorityHelper
    {
        /// <summary>
        /// The encoded default OAuth Authority URL with &lt;EnterTenantDomainHere&gt; sentinel placeholder.
        /// Used to determine if the stored value matches the default authority URL.
        /// </summary>
        private const string EncodedDefaultAuthority = "https://login.microsoftonline.com/%3CEnterTenantDomainHere%3E";

        /// <summary>
        /// Parses OAuth authority to determine cloud instance and extract authority path.
        /// </summary>
        /// <param name="tenantIdOrAuthority">Raw string from TenantId configuration - either tenant ID or full OAuth authority URL</param>
        /// <param name="logger">Optional logger for tracking parsing events</param>
        /// <returns>Tuple containing (CloudInstance, AuthorityPath) - CloudInstance indicates national cloud, AuthorityPath is tenant ID or path</returns>
        public static (AzureCloudInstance CloudInstance, string AuthorityPath) ParseAuthority(string tenantIdOrAuthority, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(tenantIdOrAuthority))
            {
                // Return default - assume commercial cloud
                return (AzureCloudInstance.AzurePublic, tenantIdOrAuthority);
            }

            // Both the URI check and the tenant-ID result use the trimmed text, so surrounding
            // spaces never reach the returned path.
            string trimmedValue = tenantIdOrAuthority.Trim();
            
            // Check if input is a valid absolute URI
            if (Uri.TryCreate(trimmedValue, UriKind.Absolute, out Uri uri))
            {
                // Validate it's an HTTP/HTTPS URL
                if (uri.Scheme == "http" || uri.Scheme == "https")
                {
                    // Uri.Host is already lower-cased by System.Uri, but GetCloudInstanceFromHost
                    // lowers it again so callers passing raw strings still match.
                    string host = uri.Host;
                    // Extract tenant ID or domain from path (e.g., /abc-123/v2.0 -> abc-123)
                    string authorityPath = uri.AbsolutePath.Trim('/');
                    
                    // Determine cloud instance from host using MSAL's built-in constants
                    AzureCloudInstance cloudInstance = GetCloudInstanceFromHost(host);
                    
                    // None means no known login host matched. The path is still returned, so
                    // callers can compare it literally instead of treating it as a tenant.
                    if (cloudInstance == AzureCloudInstance.None)
                    {
                        // Not a recognized Azure AD host - preserve original for literal string matching
                        if (logger != null)
                        {
                            logger.LogWarning($"Unrecognized OAuth authority host: {host}. Preserving original authority.");
                        }
                        return (AzureCloudInstance.None, authorityPath);
                    }
                    
                    return (cloudInstance, authorityPath);
                }
            }
            
            // If not a valid absolute URI, treat as tenant ID
            if (logger != null)
            {
                logger.LogDebug($"OAuth authority is a tenant ID: {trimmedValue}. Using AzurePublic.");
            }
            return (AzureCloudInstance.AzurePublic, trimmedValue);
        }
        
        /// <summary>
        /// Normalizes the authority into an https URL of the form https://host/path.
        /// Handles legacy host normalization: login.windows.net is silently rewritten
        /// to the current login host for the detected cloud. All other hosts are never rewritten.
        /// </summary>
        /// <param name="tenantIdOrAuthority">Raw Tenant Id value from configuration</param>
        /// <returns>Normalized authority string</returns>
        public static string NormalizeAuthority(string tenantIdOrAuthority)
        {
            if (string.IsNullOrWhiteSpace(tenantIdOrAuthority))
            {
                // Null, empty and whitespace-only values are returned unchanged rather than
                // normalized to an empty string.
                return tenantIdOrAuthority;
            }
            
            string trimmed = tenantIdOrAuthority.Trim();
            
            // Handle default sentinel values before URL parsing
            if (string.Equals(trimmed, "https://login.microsoftonline.com/<EnterTenantDomainHere>", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(trimmed, EncodedDefaultAuthority, StringComparison.OrdinalIgnoreCase))
            {
                // Both the raw and the percent-encoded placeholder map to one raw form, so later
                // comparisons against the default only need to check a single string.
                return "https://login.microsoftonline.com/<EnterTenantDomainHere>";
            }
            
            // Check if it's an absolute URI starting with http:// or https://
            if (Uri.TryCreate(trimmed, UriKind.Absolute, out Uri uri))
            {
                if (uri.Scheme == "http" || uri.Scheme == "https")
                {
                    string authorityPath = uri.AbsolutePath.Trim('/');
                    
                    // Determine cloud instance from host
                    AzureCloudInstance cloudInstance = GetCloudInstanceFromHost(uri.Host);
                    
                    // If host is unrecognized, preserve original for literal string matching
                    if (cloudInstance == AzureCloudInstance.None)
                    {
                        // Unrecognized hosts keep the caller's exact text, including scheme, case,
                        // query and trailing slash, because nothing here can safely rebuild them.
                        return trimmed;
                    }
                    
                    // Determine output host: legacy hosts are silently rewritten, all others preserved verbatim
                    string outputHost = uri.Host.ToLowerInvariant();
                    // Only the legacy alias is swapped. Other recognized hosts keep their own
                    // casing-normalized name even when MSAL would report a different one.
                    if (IsLegacyHost(outputHost))
                    {
                        string currentHost = GetAuthorityHost(cloudInstance);
                        if (!string.IsNullOrEmpty(currentHost))
                        {
                            outputHost = currentHost;
                        }
                    }
                    
                    // The output is always https, even when the input used http, and any query or
                    // fragment is discarded.
                    return $"https://{outputHost}/{authorityPath}";
                }
            }
            
            // A tenant ID (GUID) or domain is placed behind the public cloud login host
            string normalized = GetAuthorityHost(AzureCloudInstance.AzurePublic);
            return $"https://{normalized}/{trimmed}";
        }
        
        /// <summary>
        /// Returns true if the host is a known legacy alias that should be silently rewritten
        /// to the current login host for the detected cloud.
        /// </summary>
        private static bool IsLegacyHost(string host)
        {
            return host == "login.windows.net";
        }
        
        /// <summary>
        /// Gets the cloud instance from a host string (case-insensitive).
        /// Legacy v1 alias login.windows.net is recognized as a public cloud host.
        /// </summary>
        /// <param name="host">Host portion from the authority URL</param>
        /// <returns>AzureCloudInstance, or AzureCloudInstance.None if unrecognized</returns>
        private static AzureCloudInstance GetCloudInstanceFromHost(string host)
        {
            // Throws on null host. Callers only pass Uri.Host, which is never null for an absolute
            // http or https URI.
            string lowerHost = host.ToLowerInvariant();
            
            // Recognize legacy v1 alias as a public cloud host
            if (lowerHost == "login.windows.net")
            {
                return AzureCloudInstance.AzurePublic;
            }
            
            // Recognize the partner login host as China cloud
            if (lowerHost == "login.partner.microsoftonline.cn")
            {
                // This check comes before the enum scan because the partner host is not what
                // GetAuthorityHost yields for AzureChina.
                return AzureCloudInstance.AzureChina;
            }
            
            // Enumerate all AzureCloudInstance values and compare host names
            foreach (AzureCloudInstance cloud in Enum.GetValues(typeof(AzureCloudInstance)))
            {
                // None has no host, and building an app for it would only reach the catch block,
                // so it is skipped.
                if (cloud == AzureCloudInstance.None) continue;
                
                // This builds one MSAL application per enum value on every lookup. The cost grows
                // with each parse call, because nothing is cached.
                string authorityHost = GetAuthorityHost(cloud);
                if (authorityHost != null && authorityHost.Equals(lowerHost, StringComparison.OrdinalIgnoreCase))
                {
                    return cloud;
                }
            }
            
            return AzureCloudInstance.None;
        }
        
        /// <summary>
        /// Gets the authority host for a given cloud instance using MSAL's built-in constants.
        /// </summary>
        /// <param name="cloud">Cloud instance</param>
        /// <returns>Authority host, or null if cloud instance is None or unsupported</returns>
        private static string GetAuthorityHost(AzureCloudInstance cloud)
        {
            // Let MSAL resolve the host by building a placeholder application and reading its Authority
            try 
            {
                Guid dummyClientId = Guid.Empty;
                // An all-zero client ID and the "test" tenant only give the builder values it
                // accepts. Only the host of the resulting Authority is read.
                var app = PublicClientApplicationBuilder.Create(dummyClientId.ToString())
                    .WithAuthority(cloud, "test", true)
                    .Build();
                
                // Any builder or URI failure, such as an enum value this MSAL version rejects, is
                // swallowed, and the method returns null.
                string authorityUrl = app.Authority;
                Uri uriResult = new Uri(authorityUrl);
                return uriResult.Host;
            }
            catch 
            {
                // If something goes wrong, return null
                return null;
            }
        }

        /// <summary>
        /// Gets the Microsoft Graph base endpoint for a given cloud instance.
        /// </summary>
        /// <param name="cloud">Cloud instance</param>
        /// <returns>Microsoft Graph base endpoint</returns>
        public static string GetGraphEndpoint(AzureCloudInstance cloud)
        {
            // Clouds not listed, including None and AzurePublic, fall to the commercial Graph
            // endpoint.
            switch (cloud)
            {
                case AzureCloudInstance.AzureUsGovernment:
                    return "https://graph.microsoft.us";
                case AzureCloudInstance.AzureChina:
                    return "https://microsoftgraph.chinacloudapi.cn";
                case AzureCloudInstance.AzureGermany:
                    return "https://graph.microsoft.de";
                default:
                    return "https://graph.microsoft.com";
            }
        }

        /// <summary>
        /// Gets the Microsoft Graph base endpoint for a given authority.
        /// </summary>
        /// <param name="authority">OAuth authority URL</param>
        /// <returns>Microsoft Graph base endpoint</returns>
        public static string GetGraphEndpoint(string authority)
        {
            if (string.IsNullOrWhiteSpace(authority))
            {
                return GetGraphEndpoint(AzureCloudInstance.AzurePublic);
            }

            var parsed = ParseAuthority(authority);
            // Unrecognized authority hosts parse to None and therefore get the commercial
            // endpoint.
            return GetGraphEndpoint(parsed.Item1);
        }

        /// <summary>
        /// Gets the Intune portal endpoint for a given cloud instance.
        /// </summary>
        /// <param name="cloud">Cloud instance</param>
        /// <returns>Intune portal endpoint</returns>
        public static string GetIntunePortalEndpoint(AzureCloudInstance cloud)
        {
            // There is no Germany case, so AzureGermany gets the commercial Intune portal.
            switch (cloud)
            {
                case AzureCloudInstance.AzureUsGovernment:
                    return "https://intune.microsoft.us";
                case AzureCloudInstance.AzureChina:
                    return "https://intune.microsoftonline.cn";
                default:
                    return "https://intune.microsoft.com";
            }
        }

        /// <summary>
        /// Gets the Intune portal endpoint for a given authority.
        /// </summary>
        /// <param name="authority">OAuth authority URL</param>
        /// <returns>Intune portal endpoint</returns>
        public static string GetIntunePortalEndpoint(string authority)
        {
            if (string.IsNullOrWhiteSpace(authority))
            {
                return GetIntunePortalEndpoint(AzureCloudInstance.AzurePublic);
            }

            var parsed = ParseAuthority(authority);
            return GetIntunePortalEndpoint(parsed.Item1);
        }

        /// <summary>
        /// Checks if the given cloud instance is a sovereign/national cloud
        /// </summary>
        /// <param name="cloud">Cloud instance to check</param>
        /// <returns>True if sovereign cloud, false if commercial</returns>
        public static bool IsSovereignCloud(AzureCloudInstance cloud)
        {
            // None is excluded, so an unrecognized authority host is never reported as sovereign.
            return cloud != AzureCloudInstance.AzurePublic && cloud != AzureCloudInstance.None;
        }

        /// <summary>
        /// Checks if the given authority is a sovereign/national cloud
        /// </summary>
        /// <param name="authority">OAuth authority URL</param>
        /// <returns>True if sovereign cloud, false if commercial</returns>
        public static bool IsSovereignCloud(string authority)
        {
            if (string.IsNullOrWhiteSpace(authority))
            {
                // Blank input is treated as commercial, matching ParseAuthority's AzurePublic
                // default.
                return false; // Default to commercial
            }

            var (cloudInstance, _) = ParseAuthority(authority);
            return IsSovereignCloud(cloudInstance);
        }

        /// <summary>
        /// Gets a human-readable name for the cloud environment
        /// </summary>
        /// <param name="cloud">Cloud instance</param>
        /// <returns>Human-readable name</returns>
        public static string GetCloudEnvironmentName(AzureCloudInstance cloud)
        {
            // The name is the MSAL enum member name, for example "AzureUsGovernment", not a
            // display label.
            return cloud.ToString();
        }

        /// <summary>
        /// Gets a human-readable name for the cloud environment from authority
        /// </summary>
        /// <param name="authority">OAuth authority URL</param>
        /// <returns>Human-readable name</returns>
        public static string GetCloudEnvironmentName(string authority)
        {
            if (string.IsNullOrWhiteSpace(authority))
            {
                return "Unknown";
            }

            var (cloudInstance, _) = ParseAuthority(authority);
            if (cloudInstance == AzureCloudInstance.None)
            {
                // Both blank input and unrecognized hosts give "Unknown" instead of the enum name
                // "None".
                return "Unknown";
            }
            
            return GetCloudEnvironmentName(cloudInstance);
        }
    }
}
