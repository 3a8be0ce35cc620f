/*
 * Reads individual XML elements of the settings document into properties of CoreSettings, with one
 * private handler per element kind that parses text or attributes and assigns the result. Most
 * handlers catch any exception and log it through _log, so a malformed value leaves that property
 * at whatever it held before and loading carries on. The proxy, SMTP, MSTeams, notification and
 * standalone-option handlers instead let exceptions escape when _throwOnLoadFailure is set.
 * Secrets such as passwords, client secrets and webhooks pass through DecryptPassword, and
 * GetDecryptedWebHook lets plain http or https addresses through unchanged. Some handlers read
 * state that others fill: catalog migration uses the current UseTrialCatalog, and notification
 * tenants are matched against IntuneTenants.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Models;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using System;
using System.Data.SqlClient;
using System.Linq;
using System.IO;
using System.Xml.Linq;
using Microsoft.IdentityModel.Abstractions;
namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        #region Private methods

        /// <summary>
        /// Uses bool.Parse, which accepts "True" or "False" in any case with surrounding whitespace
        /// and throws on anything else such as "1"; the exception is logged and UseTrialCatalog
        /// keeps its previous value. SetCatalogUrlFromXml reads this flag, so it only takes effect
        /// there if this element was handled first.
        /// </summary>
        private void SetTrialCatalogFromXml(XElement xElement)
        {
            try
            {
                UseTrialCatalog = bool.Parse(xElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting trial catalog  from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// Converts the trimmed catalog URL into LicenseKey through MigrateCatalogUrlToLicenseKey,
        /// using whatever UseTrialCatalog holds at the moment of the call.
        /// </summary>
        private void SetCatalogUrlFromXml(XElement xElement)
        {
            try
            {
                LicenseKey = MigrateCatalogUrlToLicenseKey(xElement.Value.Trim(), UseTrialCatalog);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while settings catalog from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// Derives a license key from a catalog URL or an existing key. Trial mode wins over any
        /// input. A non-blank value of exactly 20 characters is kept as already being a key.
        /// Otherwise the value is parsed as a URI and the text after an "?id=" query prefix is
        /// returned. Blank input, a URI without a matching query, or text that fails to parse gives
        /// an empty string.
        /// </summary>
        public static string MigrateCatalogUrlToLicenseKey(string catalogUrl, bool useTrialCatalog)
        {
            try
            {
                // Checked before the input so the trial marker comes back even for null or blank
                // text.
                if (useTrialCatalog) return "Limited Trial Mode Activated";
                if (!string.IsNullOrWhiteSpace(catalogUrl))
                {
                    // Returned without URI parsing, so an existing key passes through a repeated
                    // migration untouched.
                    if (catalogUrl.Length == 20) return catalogUrl;
                    _log?.LogDebug("Migrating the catalog URL to a license key.");
                    // The Uri constructor throws on relative or malformed text; the catch below
                    // logs it and the method falls through to return an empty string.
                    Uri url = new Uri(catalogUrl);
                    // Example: a URL whose query is "?id=ABC123" returns "ABC123", which is the
                    // query minus its four-character "?id=" prefix. The prefix match ignores case,
                    // so "?ID=" works too, and any parameters after the id stay in the returned
                    // text.
                    if (url.Query.StartsWith("?id=", StringComparison.InvariantCultureIgnoreCase))
                        return url.Query.Substring(4);
                    // A case-insensitive match on the fixed trial download address also maps to
                    // the trial marker, even when useTrialCatalog is false.
                    if (string.Compare(catalogUrl, "https://rallatix.com/trial-catalog-download", true) == 0)
                        return "Limited Trial Mode Activated";
                }
            }
            catch (Exception error)
            {
                _log?.LogException("while migrating a catalog URL to a LicenseKey.", error);
            }

            // Reached for blank input, for URLs matching no rule above, and after any exception.
            return string.Empty;
        }

        /// <summary>
        /// Reads the optional "usedefault" and "EnforceTimestamping" attributes and the element
        /// text. A missing attribute leaves its flag unchanged. A bad attribute value makes
        /// bool.Parse throw, which is logged, and TimestampServerUrl is then not set at all.
        /// </summary>
        private void SetTimestampServer(XElement xElement)
        {
            try
            {
                if (xElement.HasAttributes)
                {
                    if (xElement.Attribute("usedefault") != null)
                        UseDefaultTimestampServer = bool.Parse(xElement.Attribute("usedefault").Value);
                    if (xElement.Attribute("EnforceTimestamping") != null)
                        EnforceTimestamping = bool.Parse(xElement.Attribute("EnforceTimestamping").Value);
                }
                // With the default-server flag on, the element text is ignored and the fixed
                // default address is used.
                TimestampServerUrl = UseDefaultTimestampServer ? "http://timestamp.digicert.com" : xElement.Value.Trim();
                // A custom server with empty text falls back to SetBackTimestampServerUrl.
                // _loadingBackupSettings is true during that call, so if the call leads back into
                // this method, this branch is skipped instead of being entered again.
                if (!UseDefaultTimestampServer && string.IsNullOrEmpty(TimestampServerUrl) && !_loadingBackupSettings)
                {
                    _loadingBackupSettings = true;
                    SetBackTimestampServerUrl();
                    _loadingBackupSettings = false;
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while settings catalog from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// Convert.ToInt32 throws FormatException for empty or non-numeric text and
        /// OverflowException outside the int range; both are logged and LogMaxSize keeps its prior
        /// value.
        /// </summary>
        private void SetLogMaxSize(XElement xElement)
        {
            try
            {
                LogMaxSize = Convert.ToInt32(xElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while settings LogMaxSize: {ex.Message}");
            }
        }

        /// <summary>
        /// Uses the same parsing and failure rules as SetLogMaxSize, applied to LogMaxCount.
        /// </summary>
        private void SetLogMaxCount(XElement xElement)
        {
            try
            {
                LogMaxCount = Convert.ToInt32(xElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while settings LogMaxCount: {ex.Message}");
            }
        }

        /// <summary>
        /// Sets ProxyMethod from the "method" attribute and, for explicit proxies, sets the server
        /// and credentials from child elements; it then strips any http or https scheme from
        /// ProxyUrl. A missing "method" attribute, or a missing attribute on a Server or
        /// Authentication child, throws. With _throwOnLoadFailure set, that exception reaches the
        /// caller; otherwise it is logged, and fields already assigned stay set.
        /// </summary>
        private void SetProxy(XElement xElement)
        {
            try
            {
                string strMethod = xElement.Attribute("method").Value;

                // Matching is case-sensitive. An unknown method leaves ProxyMethod and the proxy
                // fields unchanged, but the scheme stripping below still runs.
                switch (strMethod)
                {
                    case "NoProxy":
                        ProxyMethod = ProxyMethods.NoProxy;
                        break;

                    case "ExpliciteProxyWithAuth":

                        ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth;

                        // Children are read in document order, so when several Server or
                        // Authentication elements appear, the last one of each kind wins; other
                        // child names are ignored.
                        foreach (XElement arg in xElement.Elements())
                        {
                            switch (arg.Name.LocalName)
                            {
                                case "Server":
                                    ProxyUrl = arg.Attribute("name").Value;
                                    ProxyPort = int.Parse(arg.Attribute("port").Value);
                                    break;

                                case "Authentication":
                                    ProxyLogin = arg.Attribute("login").Value;
                                    ProxyPassword = DecryptPassword(arg.Attribute("password").Value);
                                    break;
                            }
                        }
                        break;

                    case "ExpliciteProxyWithoutAuth":
                        ProxyMethod = ProxyMethods.ExpliciteProxyWithoutAuth;

                        // Only the first Server child is read, because the break leaves the loop.
                        // Authentication children are not read in this mode, so any login and
                        // password set earlier stay as they were.
                        foreach (var element in xElement.Elements())
                        {
                            if (element.Name.LocalName == "Server")
                            {
                                ProxyUrl = element.Attribute("name").Value;
                                ProxyPort = int.Parse(element.Attribute("port").Value);
                                break;
                            }
                        }
                        break;
                }

                ProxyUrl = ProxyUrl?.Trim() ?? string.Empty;
                if (ProxyUrl.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase))
                    ProxyUrl = ProxyUrl.Substring("http://".Length);
                else if (ProxyUrl.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase))
                    ProxyUrl = ProxyUrl.Substring("https://".Length);
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while settings Proxy  from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// The required "active" attribute sets SendEmailReport, then each known child sets its
        /// fields and unknown children are ignored. Children are handled in document order, so when
        /// several sources set SmtpAuthMethod (the Server "authMethod" and "auth" attributes and
        /// the OAuth2 "authMethod" element), the last one read wins. Exceptions escape when
        /// _throwOnLoadFailure is set and are logged otherwise, and fields set before a failure
        /// stay in place.
        /// </summary>
        private void SetSmtp(XElement xElement)
        {
            try
            {
                SendEmailReport = bool.Parse(xElement.Attribute("active").Value);
                foreach (XElement arg in xElement.Elements())
                {
                    string localName = arg.Name.LocalName;
                    switch (localName)
                    {
                        case "Sender":
                            SmtpSender = arg.Value.ToString();
                            break;
                        case "Recipients":
                            SmtpRecipients = arg.Value.ToString();
                            break;
                        case "CCRecipients":
                            SmtpCCRecipients = arg.Value.ToString();
                            break;
                        case "Server":
                            // Enum.Parse here is case-sensitive and accepts names or numeric
                            // strings. An unknown name throws ArgumentException, which ends
                            // parsing of the whole SMTP element.
                            if (arg.Attribute("authMethod") != null)
                            {
                                SmtpAuthMethod = (SmtpAuthenticationMethod)Enum.Parse(typeof(SmtpAuthenticationMethod), arg.Attribute("authMethod").Value.ToString());
                            }
                            // When present, "auth" overrides "authMethod" from the same element.
                            // Only the exact text "True" selects Login; any other value, including
                            // "true", selects Anonymous.
                            if (arg.Attribute("auth") != null)
                            {
                                if (arg.Attribute("auth").Value == "True")
                                    SmtpAuthMethod = SmtpAuthenticationMethod.Login;

                                else
                                    SmtpAuthMethod = SmtpAuthenticationMethod.Anonymous;
                            }
                            // These four attributes are required. If one is missing, reading its
                            // Value throws, and the Server fields after it, including SmtpServer,
                            // are not set.
                            SmtpLogin = arg.Attribute("login").Value;
                            SmtpPassword = DecryptPassword(arg.Attribute("password").Value);
                            SmtpPort = int.Parse(arg.Attribute("port").Value);
                            SmtpUseTLS = bool.Parse(arg.Attribute("tls").Value);
                            // The server name is the Server element's own text, not an attribute.
                            SmtpServer = arg.Value;
                            break;
                        case "NoEmailForManualSync":
                            NoEmailForManualSync = bool.Parse(arg.Value);
                            break;
                        case "UseModernEmailReport":
                            UseModernEmailReport = bool.Parse(arg.Value);
                            break;
                        case "AdditionalEmailBodyText":
                            AdditionalEmailBodyText = arg.Value;
                            break;
                        case "EmailSubject":
                            EmailSubject = arg.Value;
                            break;
                        // An OAuth2 element without children is ignored. Its children are matched
                        // by exact local name, and unknown names are skipped.
                        case "OAuth2":
                            if (arg.HasElements)
                            {
                                foreach (XElement item in arg.Elements())
                                {
                                    switch (item.Name.LocalName)
                                    {
                                        case "UseExistingAppRegistration":
                                            UseExistingAppRegistration = bool.Parse(item.Value);
                                            break;
                                        case "SelectedExistingAppRegistration":
                                            SelectedExistingAppRegistration = item.Value;
                                            break;
                                        case "authMethod":
                                            SmtpAuthMethod = (SmtpAuthenticationMethod)Enum.Parse(typeof(SmtpAuthenticationMethod), item.Value.ToString());
                                            break;
                                        case "ClientId":
                                            OAuthClientId = item.Value;
                                            break;
                                        case "ClientSecret":
                                            // The client secret is decrypted as it is stored, like
                                            // the SMTP password.
                                            OAuthClientSecret = DecryptPassword(item.Value);
                                            break;
                                        case "TenantId":
                                            OAuthTenantId = item.Value;
                                            break;
                                        case "UseOAuthCertificateAuth":
                                            UseOAuthCertificateAuth = bool.Parse(item.Value);
                                            break;
                                        case "OAuthCertificateThumbprint":
                                            OAuthCertificateThumbprint = item.Value;
                                            break;
                                        case "OAuthCertificateStoreName":
                                            OAuthCertificateStoreName = item.Value;
                                            break;
                                    }
                                }
                            }

                            break;
                    }
                }
                // Runs after all children are read. Login with both login and password blank is
                // downgraded to Anonymous; if only one of the two is blank, Login is kept.
                if (SmtpAuthMethod == SmtpAuthenticationMethod.Login
                    && string.IsNullOrWhiteSpace(SmtpLogin)
                    && string.IsNullOrWhiteSpace(SmtpPassword)
                    )
                    SmtpAuthMethod = SmtpAuthenticationMethod.Anonymous;
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting Smtp from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// The text is stored as is, with no trimming or path checks.
        /// </summary>
        private void SetCompanyLogoImagePath(XElement xElement)
        {
            try
            {
                CompanyLogoImagePath = xElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while settings CompanyLogoImagePath: {ex.Message}");
            }
        }

        /// <summary>
        /// The text is trimmed before it is stored.
        /// </summary>
        private void SetOrganizationName(XElement xElement)
        {
            try
            {
                OrganizationName = xElement.Value.Trim();
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while settings OrganizationName: {ex.Message}");
            }
        }

        /// <summary>
        /// Rebuilds NotificationWebhooks from an element that only targets TEAMS. The "enable" and
        /// "detailed" attributes are required and parsed before the list is cleared, so a missing
        /// or bad one leaves the previous list intact. With children, each child that has non-blank
        /// text and a "label" becomes a TEAMS webhook with category ALL. Without children, the
        /// element's own text becomes one webhook under a fixed label.
        /// </summary>
        private void SetMSTeams(XElement xElement)
        {
            try
            {
                WebhookNotifications = bool.Parse(xElement.Attribute("enable").Value);
                bool detailed = bool.Parse(xElement.Attribute("detailed").Value);
                NotificationWebhooks.Clear();
                string webhook;
                if (xElement.HasElements)
                {
                    foreach (XElement arg in xElement.Elements())
                    {
                        webhook = GetDecryptedWebHook(arg.Value);
                        // Children with blank text or no label are skipped, so the list can end up
                        // empty even when the element has children.
                        if (!string.IsNullOrWhiteSpace(arg.Value) && arg.Attribute("label") != null)
                        {
                            NotificationWebhook msteam = new NotificationWebhook(arg.Attribute("label").Value, webhook, NotificationCategory.ALL, MessagingSystem.TEAMS);
                            msteam.PerProductNotifications = detailed;
                            NotificationWebhooks.Add(msteam);
                        }
                    }
                }
                else
                {
                    NotificationWebhook defaultTeam = new NotificationWebhook("VELVEREN Notifications", GetDecryptedWebHook(xElement.Value), NotificationCategory.ALL, MessagingSystem.TEAMS);
                    defaultTeam.PerProductNotifications = detailed;
                    NotificationWebhooks.Add(defaultTeam);
                }
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while reading MSTeams node: {ex.Message}");
            }
        }

        /// <summary>
        /// Rebuilds NotificationWebhooks from an element that can mix messaging targets. The
        /// required "enable" attribute sets WebhookNotifications, and the optional "target" and
        /// "detailed" attributes give defaults for all children. Each child's address comes from
        /// its text or, if it has sub-elements, from a URI child. How much of a child is read
        /// depends on its "notifyLevel" and "target" attributes, as traced below. Exceptions
        /// propagate when _throwOnLoadFailure is set and are logged otherwise.
        /// </summary>
        private void SetNotifications(XElement xElement)
        {
            try
            {
                WebhookNotifications = bool.Parse(xElement.Attribute("enable").Value);
                XAttribute targetType = xElement.Attribute("target");
                MessagingSystem MessagingTarget = default(MessagingSystem);
                // Enum.Parse accepts a case-sensitive member name or a numeric string, and the int
                // round trip casts back to MessagingSystem. Without the attribute, MessagingTarget
                // keeps the enum's default value.
                if (targetType != null) MessagingTarget = (MessagingSystem)Convert.ToInt32(Enum.Parse(typeof(MessagingSystem), xElement.Attribute("target").Value));
                XAttribute Detailed = xElement.Attribute("detailed");
                bool detailed = false;
                if (Detailed != null) { detailed = bool.Parse(xElement.Attribute("detailed").Value); }
                // The list is cleared only after the element's own attributes have parsed, so a
                // bad "enable", "target" or "detailed" keeps the previous webhooks. A failure on a
                // later child keeps the children already added.
                NotificationWebhooks.Clear();

                string webhook;
                if (xElement.HasElements)
                {
                    foreach (XElement arg in xElement.Elements())
                    {
                        webhook = string.Empty;
                        // Value here is all descendant text, so a child whose only content is a
                        // URI element still passes. A child with sub-elements but no URI gets an
                        // empty address.
                        if (!string.IsNullOrWhiteSpace(arg.Value) && arg.Attribute("label") != null)
                        {
                            if (!arg.HasElements)
                                webhook = GetDecryptedWebHook(arg.Value);
                            else
                            {
                                XElement uri = arg.Element("URI");
                                if (uri != null)
                                {
                                    webhook = GetDecryptedWebHook(uri.Value);
                                }
                            }
                            if (arg.Attribute("notifyLevel") != null)
                            {
                                // The full per-webhook form is read only when the parent has no
                                // "target" and the child has its own. Example: a parent without a
                                // target and a child with notifyLevel and target give a webhook
                                // with that child's category and target, plus its optional include
                                // flags and product lists. If the parent has a target, the child's
                                // target and flags are ignored and the branch below is used.
                                if (targetType == null && arg.Attribute("target") != null)
                                {
                                    NotificationWebhook notificationWebhook = new NotificationWebhook(arg.Attribute("label").Value, webhook, (NotificationCategory)Convert.ToInt32(Enum.Parse(typeof(NotificationCategory), arg.Attribute("notifyLevel").Value)), (MessagingSystem)Convert.ToInt32(Enum.Parse(typeof(MessagingSystem), arg.Attribute("target").Value)));
                                    // The parent's "detailed" value is applied first; a child
                                    // "PerProductNotifications" attribute, when present, overrides
                                    // it.
                                    if (Detailed != null) { notificationWebhook.PerProductNotifications = detailed; }
                                    if (arg.Attribute("IncludeAlertNotifications") != null) { notificationWebhook.IncludeAlertNotifications = bool.Parse(arg.Attribute("IncludeAlertNotifications").Value); }
                                    if (arg.Attribute("IncludeUpdateNotifications") != null) { notificationWebhook.IncludeUpdateNotifications = bool.Parse(arg.Attribute("IncludeUpdateNotifications").Value); }
                                    if (arg.Attribute("IncludeConfigMgrNotifications") != null) { notificationWebhook.IncludeConfigMgrNotifications = bool.Parse(arg.Attribute("IncludeConfigMgrNotifications").Value); }
                                    if (arg.Attribute("IncludeIntuneAppNotifications") != null) { notificationWebhook.IncludeIntuneAppNotifications = bool.Parse(arg.Attribute("IncludeIntuneAppNotifications").Value); }
                                    if (arg.Attribute("IncludeIntuneUpdateNotifications") != null) { notificationWebhook.IncludeIntuneUpdateNotifications = bool.Parse(arg.Attribute("IncludeIntuneUpdateNotifications").Value); }
                                    if (arg.Attribute("PerProductNotifications") != null) { notificationWebhook.PerProductNotifications = bool.Parse(arg.Attribute("PerProductNotifications").Value); }
                                    // Only sub-elements that have children of their own are read,
                                    // as lists chosen by name. The URI element and any other leaf
                                    // are passed over.
                                    if (arg.HasElements)
                                    {
                                        foreach (var productsInNotify in arg.Elements())
                                        {
                                            if (productsInNotify.HasElements)
                                            {
                                                switch (productsInNotify.Name.LocalName ?? "")
                                                {
                                                    case "Tenants":
                                                        // Each entry is parsed as a Guid and matched against
                                                        // IntuneTenants by Id; entries with no match are
                                                        // dropped, and a malformed Guid throws. When
                                                        // IntuneTenants is empty, the list is skipped
                                                        // without parsing, so tenants are kept only if
                                                        // IntuneTenants was loaded before this element.
                                                        if (IntuneTenants.Any())
                                                        {
                                                            foreach (var tenant in productsInNotify.Elements())
                                                            {
                                                                var tenantData = IntuneTenants.FirstOrDefault(t => t.Id == Guid.Parse(tenant.Value));
                                                                if (tenantData != null)
                                                                {
                                                                    notificationWebhook.Tenants.Add(tenantData);
                                                                }
                                                            }
                                                        }
                                                        break;
                                                    // The four product lists are filled the same way:
                                                    // each child with non-blank text is added in
                                                    // document order, and blank entries are skipped.
                                                    case "WsusProducts":
                                                        foreach (var product in productsInNotify.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                                notificationWebhook.WsusProducts.Add(product.Value);
                                                        }
                                                        break;
                                                    case "ConfigMgrProducts":
                                                        foreach (var product in productsInNotify.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                                notificationWebhook.ConfigMgrProducts.Add(product.Value);
                                                        }
                                                        break;
                                                    case "IntuneAppProducts":
                                                        foreach (var product in productsInNotify.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                                notificationWebhook.IntuneAppProducts.Add(product.Value);
                                                        }
                                                        break;
                                                    case "IntuneUpdateProducts":
                                                        foreach (var product in productsInNotify.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                                notificationWebhook.IntuneUpdateProducts.Add(product.Value);
                                                        }
                                                        break;
                                                }
                                            }

                                        }
                                    }
                                    NotificationWebhooks.Add(notificationWebhook);
                                }
                                else
                                {
                                    // The category comes from the child's notifyLevel, but the
                                    // target is the parent's, or the enum default when the parent
                                    // has none. PerProductNotifications is always taken from
                                    // "detailed", which is false when that attribute is absent.
                                    NotificationWebhook notificationWebhook = new NotificationWebhook(arg.Attribute("label").Value, webhook, (NotificationCategory)Convert.ToInt32(Enum.Parse(typeof(NotificationCategory), arg.Attribute("notifyLevel").Value)), MessagingTarget) { PerProductNotifications = detailed };
                                    NotificationWebhooks.Add(notificationWebhook);
                                }
                            }
                            else
                            {
                                // Without notifyLevel, the webhook gets category ALL and the TEAMS
                                // target, unless the parent named a target.
                                NotificationWebhook notificationWebhook = new NotificationWebhook(arg.Attribute("label").Value, webhook, NotificationCategory.ALL, targetType == null ? MessagingSystem.TEAMS : MessagingTarget);
                                if (Detailed != null) { notificationWebhook.PerProductNotifications = detailed; }
                                NotificationWebhooks.Add(notificationWebhook);
                            }
                        }
                    }
                }
                else
                {
                    // An element without children gives one webhook under a fixed label with
                    // category ALL; only a self-closing element, the case IsEmpty reports, leaves
                    // the list empty.
                    if (!xElement.IsEmpty) NotificationWebhooks.Add(new NotificationWebhook("VELVEREN Notifications", GetDecryptedWebHook(xElement.Value), NotificationCategory.ALL));
                }
                if (!string.IsNullOrWhiteSpace((int)MessagingTarget + string.Empty) && MessagingTarget == MessagingSystem.TEAMS && NotificationWebhooks.Count > 0)
                {
                    if (NotificationWebhooks[0].WebHook.ToLower().Contains("slack.com"))
                    {
                        MessagingTarget = MessagingSystem.SLACK;
                    }
                }
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogException("while reading Notifications node: ", ex);
            }
        }

        /// <summary>
        /// Values containing ':' or '.' may be plain URLs. They are returned unchanged unless
        /// _throwOnLoadFailure is set, in which case only absolute http or https URIs pass straight
        /// through. All other values, including blank ones, go through DecryptPassword. Example:
        /// with the flag set, an absolute https address is returned as is, while an ftp address is
        /// sent to decryption.
        /// </summary>
        private string GetDecryptedWebHook(string value)
        {
            // Teams or Slack webhook are URLs, so decrypting them is not useful
            if (!string.IsNullOrWhiteSpace(value))
            {
                if (value.Contains(":") || value.Contains("."))
                {
                    // If this is a valid web URI, it's plain text and not encrypted
                    Uri url;
                    bool isWebUri = Uri.TryCreate(value, UriKind.Absolute, out url) &&
                                    (url.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) || url.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase));

                    if (!_throwOnLoadFailure || isWebUri)
                        return value;
                }
            }

            string decryptedValue = DecryptPassword(value);

            // With foreign-key encryption, the decrypted result is returned even if empty, so the
            // stored text is never used as a fallback here.
            if (_secretsEncryptedWithForeignKeys)
                return decryptedValue;

            // On the other hand, assume that fallback encryption was used if we get here
            // In this case, just get back the secret from what is stored in the XML config.
            if (string.IsNullOrEmpty(decryptedValue))
                decryptedValue = value;

            return decryptedValue;
        }

        /// <summary>
        /// The element text sets ShowUpdates through bool.Parse. The optional "usesystemaccount",
        /// "login" and "password" attributes set the SQL fields, with the password decrypted. A bad
        /// text value throws before any attribute is read.
        /// </summary>
        private void SetWsusStandaloneOptions(XElement currentElement)
        {
            try
            {
                ShowUpdates = bool.Parse(currentElement.Value);
                if (currentElement.HasAttributes)
                {
                    if (currentElement.Attribute("usesystemaccount") != null)
                        UseSystemAccount = Convert.ToBoolean(currentElement.Attribute("usesystemaccount").Value);
                    if (currentElement.Attribute("login") != null)
                        SqlLogin = currentElement.Attribute("login").Value;
                    if (currentElement.Attribute("password") != null)
                        SqlPassword = DecryptPassword(currentElement.Attribute("password").Value);
                }
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting ShowUpdates from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// Uses bool.Parse; a bad value is logged and LaunchConfigManagerSupSync keeps its previous
        /// value.
        /// </summary>
        private void SetConfigMgrSUPSyncOption(XElement currentElement)
        {
            try
            {
                LaunchConfigManagerSupSync = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting ConfigurationManagerSync from XML:{ex.Message}");
            }
        }

        /// <summary>
        /// Follows the same boolean rules as SetConfigMgrSUPSyncOption, applied to
        /// EnableSyncPriority.
        /// </summary>
        private void SetEnableSyncPriorityOption(XElement currentElement)
        {
            try
            {
                EnableSyncPriority = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting EnableSyncPriority from XML: {ex.Message}");
            }
        }
        #region Sync Priority Parsing

        /// <summary>
        /// Enum.TryParse ignores case and also accepts numeric strings, including numbers that are
        /// not named members. Text it cannot parse is skipped without logging, so the catch is
        /// reached only if reading the element itself fails.
        /// </summary>
        private void SetSyncPriorityMinimumSeverityOption(XElement currentElement)
        {
            try
            {
                if (Enum.TryParse<WsusSecurityRating>(currentElement.Value, true, out var severity))
                {
                    SyncPriorityMinimumSeverity = severity;
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SyncPriorityMinimumSeverity from XML: {ex.Message}");
            }
        }

        /// <summary>
        /// Non-integers and negative values are ignored without logging. Example: "3" sets the
        /// count to 3, "0" is accepted, and "-1" or "abc" leave the previous count in place.
        /// </summary>
        private void SetSyncPriorityMinimumCveCountOption(XElement currentElement)
        {
            try
            {
                if (int.TryParse(currentElement.Value, out var count) && count >= 0)
                {
                    SyncPriorityMinimumCveCount = count;
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SyncPriorityMinimumCveCount from XML: {ex.Message}");
            }
        }

        #endregion Sync Priority Parsing

        /// <summary>
        /// The path text is stored verbatim and untrimmed; an empty element sets an empty string.
        /// </summary>
        private void SetLocalContentRepository(XElement currentElement)
        {
            try
            {
                LocalContentRepository = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting local content repository path: {ex.Message}");
            }
        }

        /// <summary>
        /// Follows the same rules as SetLocalContentRepository, applied to
        /// AdditionalContentRepository.
        /// </summary>
        private void SetAdditionalContentRepository(XElement currentElement)
        {
            try
            {
                AdditionalContentRepository = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting additional content repository path: {ex.Message}");
            }
        }

        /// <summary>
        /// Uses bool.Parse; a bad value is logged and the previous setting is kept.
        /// </summary>
        private void SetUseLocalContentRepositoryFirst(XElement currentElement)
        {
            try
            {
                UseLocalContentRepositoryAsPrimarySource = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SetUseLocalContentRepositoryFirst: {ex.Message}");
            }
        }

        /// <summary>
        /// The text is stored verbatim, with no trimming or validation.
        /// </summary>
        private void SetLocalSdp(XElement currentElement)
        {
            try
            {
                LocalSdp = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting the local SDP: {ex.Message}");
            }
        }

        /// <summary>
        /// The text is stored verbatim as one string; any splitting into products is left to its
        /// readers.
        /// </summary>
        private void SetCustomSupportedProducts(XElement currentElement)
        {
            try
            {
                CustomSupportedProducts = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting custom supported products: {ex.Message}");
            }
        }

        /// <summary>
        /// Uses bool.Parse; a bad value is logged and DeleteLocalContentFile is left unchanged.
        /// </summary>
        private void SetDeleteLocalContentFile(XElement currentElement)
        {
            try
            {
                DeleteLocalContentFile = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Delete Local Content File: {ex.Message}");
            }
        }

        /// <summary>
        /// Uses bool.Parse; a bad value is logged and DisableSelfUpdate is left unchanged.
        /// </summary>
        private void SetDisableSelfUpdate(XElement currentElement)
        {
            try
            {
                DisableSelfUpdate = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Disable SelfUpdate: {ex.Message}");
            }
        }

        #endregion Private methods
    }
}
