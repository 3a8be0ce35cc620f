/*
 * Reads general, connection, e-mail, notification, WSUS, ConfigMgr and package settings of
 * CoreSettings from XML elements, mostly through one private setter per element that parses its
 * text or attributes into properties. Each setter catches its own exceptions and logs them through
 * _log, so a bad value is reported rather than raised. Setters with a `when
 * (!_throwOnLoadFailure)` filter let the exception escape when that flag is set. Some setters
 * depend on state left by others: the catalog migration reads UseTrialCatalog, and the
 * notification readers clear and rebuild NotificationWebhooks and look up IntuneTenants. Secrets
 * pass through DecryptPassword, and GetDecryptedWebHook decides when webhook text is already
 * plain.
 */
using PelbeFen;
using TordeNia;
using velveren.Logger.Extensions;
using System;
using System.Linq;
using System.Xml.Linq;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        #region Methods

        #region General Settings

        /// <summary>
        /// Boolean.Parse accepts "true" or "false" in any case, with surrounding whitespace. Any
        /// other text, such as "1", throws and is only logged, so UseTrialCatalog keeps its value.
        /// The catalog URL migration reads this flag, so this element has to be read before the
        /// catalog element for the flag to count there.
        /// </summary>
        private void SetTrialCatalogFromXml(XElement xElement)
        {
            try
            {
                UseTrialCatalog = Boolean.Parse(xElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting trial catalog  from XML: " + exc.Message);
            }
        }

        /// <summary>
        /// Builds LicenseKey from the stored catalog URL and the current UseTrialCatalog. The
        /// migration logs its own failures and returns an empty key, so this catch only sees
        /// failures outside it, such as a null element.
        /// </summary>
        private void SetCatalogUrlFromXml(XElement xElement)
        {
            try
            {
                LicenseKey = MigrateCatalogUrlToLicenseKey(xElement.Value.Trim(), UseTrialCatalog);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while settings catalog from XML: " + exc.Message);
            }
        }

        
        /// <summary>
        /// Tries each case in order. A set trial flag wins first. A value whose length equals
        /// GraphItemsPerPageMin is then taken as already a key. Next comes the id query value, and
        /// then one fixed trial URL. Blank input and any other URL return an empty string. So does
        /// text that Uri cannot parse as absolute, because the constructor throws and the catch
        /// logs it.
        /// </summary>
        public static string MigrateCatalogUrlToLicenseKey(string catalogUrl, bool useTrialCatalog)
        {
            try
            {
                if (useTrialCatalog)
                {
                    return "Limited Trial Mode Activated";
                }
                if (!string.IsNullOrWhiteSpace(catalogUrl))
                {
                    // A value of exactly this length skips URI parsing and comes back untouched,
                    // so a key that was already migrated passes through on later loads.
                    if (catalogUrl.Length == GraphItemsPerPageMin)
                    {
                        return catalogUrl;
                    }
                    _log?.LogDebug("Migrating the catalog URL to a license key.");
                    var uri = new Uri(catalogUrl);
                    if (uri.Query.StartsWith("?id=", StringComparison.InvariantCultureIgnoreCase))
                    {
                        return uri.Query.Substring(4);
                    }
                    
                    // The whole URL is compared, ignoring case, so any extra path or query makes
                    // it fall through to the empty result.
                    if (string.Compare(catalogUrl, "https://rallatix.com/trial-catalog-download", ignoreCase: true) == 0)
                    {
                        return "Limited Trial Mode Activated";
                    }

                }
            }
            catch (Exception ex)
            {
                _log?.LogException("while migrating a catalog URL to a LicenseKey.", ex);
            }
            return string.Empty;
        }

        /// <summary>
        /// The usedefault and EnforceTimestamping attributes are each optional. A missing attribute
        /// keeps the property's current value, so UseDefaultTimestampServer may come from earlier
        /// state.
        /// </summary>
        private void SetTimestampServer(XElement xElement)
        {
            try
            {
                if (xElement.HasAttributes)
                {
                    if (xElement.Attribute("usedefault") != null)
                    {
                        UseDefaultTimestampServer = Boolean.Parse(xElement.Attribute("usedefault").Value);
                    }
                    if (xElement.Attribute("EnforceTimestamping") != null)
                    {
                        EnforceTimestamping = Boolean.Parse(xElement.Attribute("EnforceTimestamping").Value);
                    }
                }
                // With the default in use, the element text is ignored and a fixed URL is stored.
                // Otherwise the trimmed text is used, and it may be empty.
                TimestampServerUrl = UseDefaultTimestampServer ? "http://timestamp.digicert.com" : xElement.Value.Trim();
                // An empty custom URL falls back to SetBackTimestampServerUrl.
                // _loadingBackupSettings is set around that call and checked here, so if the
                // fallback reaches this method again, the nested call does not start another
                // fallback.
                if (!UseDefaultTimestampServer && string.IsNullOrEmpty(TimestampServerUrl) && !_loadingBackupSettings)
                {
                    _loadingBackupSettings = true;
                    SetBackTimestampServerUrl();
                    _loadingBackupSettings = false;
                }
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while settings catalog from XML: " + exc.Message);
            }
        }

        #region "Log file settings"
        
        /// <summary>
        /// Convert.ToInt32 throws on non-numeric text and on values outside Int32, such as
        /// "3000000000". Both cases are logged, and LogMaxSize keeps its value.
        /// </summary>
        private void SetLogMaxSize(XElement xElement)
        {
            try
            {
                LogMaxSize = Convert.ToInt32(xElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while settings LogMaxSize: " + exc.Message);
            }
        }

        /// <summary>
        /// Same parsing and failure handling as LogMaxSize, applied to LogMaxCount.
        /// </summary>
        private void SetLogMaxCount(XElement xElement)
        {
            try
            {
                LogMaxCount = Convert.ToInt32(xElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while settings LogMaxCount: " + exc.Message);
            }
        }

        #endregion

        #endregion

        #region Connection Settings

        /// <summary>
        /// The method attribute is required. Without it, .Value throws a NullReferenceException,
        /// which is logged unless _throwOnLoadFailure is set, and the URL clean-up below is then
        /// skipped. An unknown method value changes no proxy field but still runs the clean-up.
        /// </summary>
        private void SetProxy(XElement xElement)
        {
            try
            {
                switch (xElement.Attribute("method").Value)
                {
                    case "NoProxy":
                        ProxyMethod = Enums.ProxyMethods.NoProxy;
                        break;
                    case "ExpliciteProxyWithAuth":
                        ProxyMethod = Enums.ProxyMethods.ExpliciteProxyWithAuth;
                        // Every child is visited, so with several Server or Authentication
                        // children the last one wins. A missing name, port, login or password
                        // attribute throws and stops the rest of the read.
                        foreach (XElement Item in xElement.Elements())
                        {
                            switch (Item.Name.LocalName)
                            {
                                case "Server":
                                    ProxyUrl = Item.Attribute("name").Value;
                                    ProxyPort = int.Parse(Item.Attribute("port").Value);
                                    break;

                                case "Authentication":
                                    ProxyLogin = Item.Attribute("login").Value;
                                    ProxyPassword = DecryptPassword(Item.Attribute("password").Value);
                                    break;
                            }
                        }
                        break;
                    case "ExpliciteProxyWithoutAuth":
                        ProxyMethod = Enums.ProxyMethods.ExpliciteProxyWithoutAuth;
                        // The inner break leaves the foreach, so only the first Server child is
                        // used. ProxyLogin and ProxyPassword are not touched here and keep what
                        // they held.
                        foreach (XElement Item in xElement.Elements())
                        {
                            if (Item.Name.LocalName == "Server")
                            {
                                ProxyUrl = Item.Attribute("name").Value;
                                ProxyPort = int.Parse(Item.Attribute("port").Value);
                                break;
                            }
                        }
                        break;
                }
                ProxyUrl = ProxyUrl?.Trim() ?? string.Empty;
                if (ProxyUrl.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase))
                {
                    ProxyUrl = ProxyUrl.Substring("http://".Length);
                }
                else if (ProxyUrl.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase))
                {
                    ProxyUrl = ProxyUrl.Substring("https://".Length);
                }
            }
            catch (Exception exc) when (!_throwOnLoadFailure)
            {
                _log?.LogError("An error occurred while settings Proxy  from XML: " + exc.Message);
            }
        }

        #endregion

        #region Email setting

        /// <summary>
        /// The active attribute is required. Children are applied in document order, so later
        /// elements override earlier ones. SmtpAuthMethod is written both by Server and by the
        /// OAuth2 authMethod child, and whichever comes last wins. A throw part-way keeps the
        /// fields already set.
        /// </summary>
        private void SetSmtp(XElement xElement)
        {
            try
            {
                SendEmailReport = Boolean.Parse(xElement.Attribute("active").Value);
                foreach (XElement Item in xElement.Elements())
                {
                    switch (Item.Name.LocalName)
                    {
                        case "Sender":
                            SmtpSender = Item.Value;
                            break;
                        case "Recipients":
                            SmtpRecipients = Item.Value;
                            break;
                        case "CCRecipients":
                            SmtpCCRecipients = Item.Value;
                            break;
                        case "Server":
                            // The authMethod attribute is applied first, so when the older auth
                            // attribute is also present, auth decides the result.
                            if (Item.Attribute("authMethod") != null)
                            {
                                SmtpAuthMethod = (Enums.SmtpAuthenticationMethod)Enum.Parse(typeof(Enums.SmtpAuthenticationMethod), Item.Attribute("authMethod").Value);
                            }
                            if (Item.Attribute("auth") != null) // Probably old  settings file
                            {
                                // This is an ordinal comparison, so only exactly "True" enables
                                // credentials. "true" gives Anonymous.
                                if (Item.Attribute("auth").Value == "True")
                                {
                                    SmtpAuthMethod = Enums.SmtpAuthenticationMethod.UserCredentials;
                                }
                                else
                                {
                                    SmtpAuthMethod = Enums.SmtpAuthenticationMethod.Anonymous;
                                }
                            }
                            // The login, password, port and tls attributes are required on Server.
                            // A missing one throws, and outside throw mode the remaining children
                            // go unread. SmtpServer comes from the element text itself.
                            SmtpLogin = Item.Attribute("login").Value;
                            SmtpPassword = DecryptPassword(Item.Attribute("password").Value);
                            SmtpPort = int.Parse(Item.Attribute("port").Value);
                            SmtpUseTLS = Boolean.Parse(Item.Attribute("tls").Value);
                            SmtpServer = Item.Value;
                            break;
                        case "NoEmailForManualSync":
                            NoEmailForManualSync = Boolean.Parse(Item.Value);
                            break;
                        case "UseModernEmailReport":
                            UseModernEmailReport = Boolean.Parse(Item.Value);
                            break;
                        case "AdditionalEmailBodyText":
                            AdditionalEmailBodyText = Item.Value;
                            break;
                        case "EmailSubject":
                            EmailSubject = Item.Value;
                            break;
                        // Reads OAuth values from nested elements. Names not listed are ignored,
                        // and ClientSecret is decrypted like the other passwords.
                        case "OAuth2":
                            foreach (XElement oauthElement in Item.Elements())
                            {
                                switch (oauthElement.Name.LocalName)
                                {
                                    case "UseExistingAppRegistration":
                                        UseExistingAppRegistration = Boolean.Parse(oauthElement.Value);
                                        break;
                                    case "SelectedExistingAppRegistration":
                                        SelectedExistingAppRegistration = oauthElement.Value;
                                        break;
                                    case "authMethod":
                                        SmtpAuthMethod = (Enums.SmtpAuthenticationMethod)Enum.Parse(typeof(Enums.SmtpAuthenticationMethod), oauthElement.Value);
                                        break;
                                    case "ClientId":
                                        OAuthClientId = oauthElement.Value;
                                        break;
                                    case "ClientSecret":
                                        OAuthClientSecret = DecryptPassword(oauthElement.Value);
                                        break;
                                    case "TenantId":
                                        OAuthTenantId = oauthElement.Value;
                                        break;
                                    case "UseOAuthCertificateAuth":
                                        UseOAuthCertificateAuth = Boolean.Parse(oauthElement.Value);
                                        break;
                                    case "OAuthCertificateThumbprint":
                                        OAuthCertificateThumbprint = oauthElement.Value;
                                        break;
                                    case "OAuthCertificateStoreName":
                                        OAuthCertificateStoreName = oauthElement.Value;
                                        break;
                                }
                            }
                            break;
                    }
                }
                // Credentials mode with both login and password blank becomes Anonymous. A login
                // without a password, or a password without a login, keeps UserCredentials.
                if (SmtpAuthMethod == Enums.SmtpAuthenticationMethod.UserCredentials &&
                    string.IsNullOrWhiteSpace(SmtpLogin) && string.IsNullOrWhiteSpace(SmtpPassword))
                {
                    SmtpAuthMethod = Enums.SmtpAuthenticationMethod.Anonymous;
                }
            }
            catch (Exception exc) when (!_throwOnLoadFailure)
            {
                _log?.LogError("An error occurred while setting Smtp from XML: " + exc.Message);
            }
        }

        /// <summary>
        /// XElement.Value is never null, so an empty element stores an empty path.
        /// </summary>
        private void SetCompanyLogoImagePath(XElement xElement)
        {
            try
            {
                CompanyLogoImagePath = xElement.Value;
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while settings CompanyLogoImagePath: " + exc.Message);
            }
        }

        #endregion

        #region NotificationSettings

        /// <summary>
        /// Surrounding whitespace is trimmed, so text made only of spaces becomes an empty name.
        /// </summary>
        private void SetOrganizationName(XElement xElement)
        {
            try
            {
                this.OrganizationName = xElement.Value.Trim();
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while settings OrganizationName: " + exc.Message);
            }
        }

        /// <summary>
        /// Reads the older notification layout. The enable and detailed attributes are both
        /// required and apply to every webhook built here, each with category All and the MSTeams
        /// system. The list is cleared first, so a failure after that point leaves it partly
        /// rebuilt or empty.
        /// </summary>
        private void SetMSTeams(XElement xElement)
        {
            try
            {
                WebhookNotifications = Boolean.Parse(xElement.Attribute("enable").Value);
                var perProduct = Boolean.Parse(xElement.Attribute("detailed").Value);

                NotificationWebhooks.Clear();
                if (xElement.HasElements)
                {
                    foreach (var item in xElement.Elements())
                    {
                        // Decryption runs for every child, but only children with non-blank text
                        // and a label attribute are added. The others are dropped without a log
                        // entry.
                        var value = GetDecryptedWebHook(item.Value);
                        if (!string.IsNullOrWhiteSpace(item.Value) && item.Attribute("label") != null)
                        {
                            var newMSTeams = new NotificationWebhook(item.Attribute("label").Value, value, Enums.NotificationCategory.All, Enums.MessagingSystem.MSTeams);
                            newMSTeams.PerProductNotifications = perProduct;
                            NotificationWebhooks.Add(newMSTeams);
                        }
                    }
                }
                else
                {
                    // With no child elements, the element's own text becomes the single webhook
                    // under a fixed label. It is added even when that text is empty.
                    var newMSTeams = new NotificationWebhook("VELVEREN Notifications", GetDecryptedWebHook(xElement.Value), Enums.NotificationCategory.All, Enums.MessagingSystem.MSTeams);
                    newMSTeams.PerProductNotifications = perProduct;
                    NotificationWebhooks.Add(newMSTeams);
                }
            }
            catch (Exception exc) when (!_throwOnLoadFailure)
            {
                _log?.LogError("An error occurred while reading MSTeams node: " + exc.Message);
            }
        }

        /// <summary>
        /// Reads the newer notification layout. A root target attribute sets one messaging system
        /// for all items; without it, each item may name its own. The optional root detailed value
        /// defaults to false. The list is cleared before the items are parsed into it.
        /// </summary>
        private void SetNotifications(XElement xElement)
        {
            try
            {
                WebhookNotifications = Boolean.Parse(xElement.Attribute("enable").Value);
                XAttribute attr = xElement.Attribute("target");
                Enums.MessagingSystem multiTargetEnum = default(Enums.MessagingSystem);
                if (attr != null)
                {
                    // Enum.Parse accepts a member name or a numeric string, and the result is
                    // converted to int and cast back. Without the attribute, multiTargetEnum stays
                    // at the enum's zero value. Later branches test attr for null, not this value,
                    // to tell that the target is absent.
                    multiTargetEnum = (Enums.MessagingSystem)Convert.ToInt32(Enum.Parse(typeof(Enums.MessagingSystem), xElement.Attribute("target").Value));
                }

                XAttribute attrPerProduct = xElement.Attribute("detailed");
                bool perProduct = false;
                if (attrPerProduct != null)
                {
                    perProduct = Boolean.Parse(xElement.Attribute("detailed").Value);
                }

                NotificationWebhooks.Clear();
                if (xElement.HasElements)
                {
                    foreach (XElement item in xElement.Elements())
                    {
                        string value = string.Empty;
                        // item.Value joins the text of all descendants, so an item whose only
                        // content is a URI child still passes this check. Items with blank text or
                        // no label are skipped.
                        if (!string.IsNullOrWhiteSpace(item.Value) && item.Attribute("label") != null)
                        {
                            // A flat item holds the webhook as its own text. An item with children
                            // takes it from a URI child, and without one, value stays empty.
                            if (!item.HasElements)
                            {
                                value = GetDecryptedWebHook(item.Value);
                            }
                            else
                            {
                                var webHookElement = item.Element("URI");
                                if (webHookElement != null)
                                {
                                    value = GetDecryptedWebHook(webHookElement.Value);
                                }
                            }

                            if (item.Attribute("notifyLevel") != null)
                            {
                                // A per-item target counts only when the root has none. This
                                // branch also reads the per-item Include flags and product lists.
                                // The else branch uses the root system and the root detailed value
                                // and reads no extras.
                                if (attr == null && item.Attribute("target") != null)
                                {
                                    var nw = new NotificationWebhook(item.Attribute("label").Value, value, (Enums.NotificationCategory)Convert.ToInt32(Enum.Parse(typeof(Enums.NotificationCategory), item.Attribute("notifyLevel").Value)), (Enums.MessagingSystem)Convert.ToInt32(Enum.Parse(typeof(Enums.MessagingSystem), item.Attribute("target").Value)));
                                    // The root detailed value is copied only when the root had the
                                    // attribute. An item PerProductNotifications attribute, read
                                    // further down, overrides it.
                                    if (attrPerProduct != null)
                                    {
                                        nw.PerProductNotifications = perProduct;
                                    }
                                    if (item.Attribute("IncludeAlertNotifications") != null)
                                    {
                                        nw.IncludeAlertNotifications = Boolean.Parse(item.Attribute("IncludeAlertNotifications").Value);
                                    }
                                    if (item.Attribute("IncludeUpdateNotifications") != null)
                                    {
                                        nw.IncludeUpdateNotifications = Boolean.Parse(item.Attribute("IncludeUpdateNotifications").Value);
                                    }
                                    if (item.Attribute("IncludeConfigMgrNotifications") != null)
                                    {
                                        nw.IncludeConfigMgrNotifications = Boolean.Parse(item.Attribute("IncludeConfigMgrNotifications").Value);
                                    }
                                    if (item.Attribute("IncludeIntuneAppNotifications") != null)
                                    {
                                        nw.IncludeIntuneAppNotifications = Boolean.Parse(item.Attribute("IncludeIntuneAppNotifications").Value);
                                    }
                                    if (item.Attribute("IncludeIntuneUpdateNotifications") != null)
                                    {
                                        nw.IncludeIntuneUpdateNotifications = Boolean.Parse(item.Attribute("IncludeIntuneUpdateNotifications").Value);
                                    }
                                    if (item.Attribute("PerProductNotifications") != null)
                                    {
                                        nw.PerProductNotifications = Boolean.Parse(item.Attribute("PerProductNotifications").Value);
                                    }
                                    if (item.HasElements)
                                    {
                                        foreach (XElement elem in item.Elements())
                                        {
                                            // Only children that have children of their own are
                                            // read, so the URI element and empty lists are passed
                                            // over.
                                            if (elem.HasElements)
                                            {
                                                switch (elem.Name.LocalName ?? "")
                                                {
                                                    case "Tenants":
                                                        // Tenants are matched by Guid against the
                                                        // IntuneTenants already loaded, and ids not found
                                                        // are dropped. Guid.Parse throws on malformed text
                                                        // and aborts the whole method, but this only happens
                                                        // when IntuneTenants has entries.
                                                        if (IntuneTenants.Any())
                                                        {
                                                            foreach (var tenant in elem.Elements())
                                                            {
                                                                var selTenant = IntuneTenants.FirstOrDefault(t => t.Id == Guid.Parse(tenant.Value));
                                                                if (selTenant != null)
                                                                {
                                                                    nw.Tenants.Add(selTenant);
                                                                }
                                                            }
                                                        }

                                                        break;

                                                    case "WsusProducts":
                                                        // Blank product entries are skipped. The same rule
                                                        // holds for the other three product lists below.
                                                        foreach (var product in elem.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                            {
                                                                nw.WsusProducts.Add(product.Value);
                                                            }
                                                        }
                                                        break;

                                                    case "ConfigMgrProducts":
                                                        foreach (var product in elem.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                            {
                                                                nw.ConfigMgrProducts.Add(product.Value);
                                                            }
                                                        }
                                                        break;

                                                    case "IntuneAppProducts":
                                                        foreach (var product in elem.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                            {
                                                                nw.IntuneAppProducts.Add(product.Value);
                                                            }
                                                        }
                                                        break;

                                                    case "IntuneUpdateProducts":
                                                        foreach (var product in elem.Elements())
                                                        {
                                                            if (!string.IsNullOrWhiteSpace(product.Value))
                                                            {
                                                                nw.IntuneUpdateProducts.Add(product.Value);
                                                            }
                                                        }
                                                        break;
                                                }
                                            }
                                        }
                                    }
                                    NotificationWebhooks.Add(nw);
                                }
                                else
                                {
                                    // Reached when the root names a target or the item has none.
                                    // The webhook gets the root system, which is the zero value
                                    // when the root lacks target, and the root detailed value,
                                    // which defaults to false.
                                    var notificationWebHook = new NotificationWebhook(item.Attribute("label").Value, value, (Enums.NotificationCategory)Convert.ToInt32(Enum.Parse(typeof(Enums.NotificationCategory), item.Attribute("notifyLevel").Value)), multiTargetEnum);
                                    notificationWebHook.PerProductNotifications = perProduct;
                                    NotificationWebhooks.Add(notificationWebHook);
                                }
                            }
                            else
                            {
                                // An item without notifyLevel gets category All. Its system is
                                // MSTeams unless the root names a target.
                                var newMSTeams = new NotificationWebhook(item.Attribute("label").Value, value, Enums.NotificationCategory.All, attr == null ? Enums.MessagingSystem.MSTeams : multiTargetEnum);
                                // Unlike the branch above, PerProductNotifications is set here
                                // only when the root has the detailed attribute.
                                if (attrPerProduct != null)
                                {
                                    newMSTeams.PerProductNotifications = perProduct;
                                }
                                NotificationWebhooks.Add(newMSTeams);
                            }
                        }
                    }
                }
                else
                {
                    // IsEmpty is true only for the self-closing form, which adds nothing. A start
                    // and end tag with no text is not IsEmpty, so it adds a webhook with empty
                    // text under the fixed label.
                    if (!xElement.IsEmpty)
                    {
                        NotificationWebhooks.Add(new NotificationWebhook("VELVEREN Notifications", GetDecryptedWebHook(xElement.Value), Enums.NotificationCategory.All));
                    }
                }

                if (!String.IsNullOrWhiteSpace(multiTargetEnum.ToString()) && multiTargetEnum == Enums.MessagingSystem.MSTeams)
                {
                    if (NotificationWebhooks.Count > 0 && NotificationWebhooks[0].WebHook.ToLower().Contains("slack.com"))
                    {
                        multiTargetEnum = Enums.MessagingSystem.Slack;
                    }
                }

            }
            catch (Exception exc) when (!_throwOnLoadFailure)
            {
                _log?.LogException("while reading Notifications node: ", exc);
            }
        }

        /// <summary>
        /// Chooses between the stored text and its decryption. Blank input, and text with neither
        /// ':' nor '.', go straight to DecryptPassword.
        /// </summary>
        private string GetDecryptedWebHook(string value)
        {
            if (!string.IsNullOrWhiteSpace(value))
            {
                // if value contains ":" or "." it means it is not an encrypted value
                if (value.Contains(":") || value.Contains("."))
                {
                    var isValidAbsoluteUri = Uri.TryCreate(value, UriKind.Absolute, out var result) &&
                                             (result.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) ||
                                              result.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase));
                    if (!_throwOnLoadFailure || isValidAbsoluteUri)
                        return value;
                }
            }

            // With _secretsEncryptedWithForeignKeys set, an empty decryption result stays empty
            // rather than falling back to the stored text.
            string decrypted = DecryptPassword(value);
            
            // Return decrypted if foreign secrets are retained
            if (_secretsEncryptedWithForeignKeys)
                return decrypted;
            
            // If decrypt fails, use the encrypted value
            if (string.IsNullOrEmpty(decrypted))
                decrypted = value;
               
            return decrypted;
        }

        #endregion

        #region WSUS settings

        /// <summary>
        /// The element text sets ShowUpdates and must parse as a boolean. If it does not, the
        /// optional SQL attributes are not read. Each attribute is applied only when present;
        /// otherwise its property keeps its value.
        /// </summary>
        private void SetWsusStandaloneOptions(XElement currentElement)
        {
            try
            {
                this.ShowUpdates = Boolean.Parse(currentElement.Value);
                if (currentElement.HasAttributes)
                {
                    if (currentElement.Attribute("usesystemaccount") != null)
                    {
                        this.UseSystemAccount = Convert.ToBoolean(currentElement.Attribute("usesystemaccount").Value);
                    }
                    if (currentElement.Attribute("login") != null)
                    {
                        this.SqlLogin = currentElement.Attribute("login").Value;
                    }
                    if (currentElement.Attribute("password") != null)
                    {
                        this.SqlPassword = DecryptPassword(currentElement.Attribute("password").Value);
                    }

                }
            }
            catch (Exception exc) when (!_throwOnLoadFailure)
            {
                _log?.LogError("An error occurred while setting ShowUpdates from XML: " + exc.Message);
            }
        }

        #endregion

        #region ConfigMgr settings

        /// <summary>
        /// Text other than true or false, in any case, throws and is logged, and
        /// LaunchConfigManagerSupSync keeps its value.
        /// </summary>
        private void SetConfigMgrSUPSyncOption(XElement currentElement)
        {
            try
            {
                LaunchConfigManagerSupSync = Boolean.Parse(currentElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting ConfigurationManagerSync from XML:" + exc.Message);
            }
        }

        /// <summary>
        /// After setting the global flag, the value is passed with _legacyPriorityEnabledIds to
        /// ApplyLegacyPriority as a setter on each target r. A parse failure skips both steps.
        /// </summary>
        private void SetEnableSyncPriorityOption(XElement currentElement)
        {
            try
            {
                EnableSyncPriority = Boolean.Parse(currentElement.Value);
			
                // The lambda captures this local copy, so it writes the value parsed here even if
                // EnableSyncPriority changes before the setter runs.
                var legacyEnabled = EnableSyncPriority;

                ApplyLegacyPriority(_legacyPriorityEnabledIds, r => r.EnableSyncPriority = legacyEnabled);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting EnableSyncPriority from XML: " + exc.Message);
            }
        }

        private void SetSyncPriorityMinimumSeverityOption(XElement currentElement)
        {
            try
            {
                // Parsing ignores case and never throws, and Enum.TryParse also accepts numeric
                // strings. Unparseable text leaves SyncPriorityMinimumSeverity and the legacy
                // targets untouched and logs nothing.
                if (Enum.TryParse<Enums.WsusSecurityRating>(currentElement.Value, true, out var rating))
                {
                    SyncPriorityMinimumSeverity = rating;
                    ApplyLegacyPriority(_legacyPrioritySeverityIds, r => r.SyncPriorityMinimumSeverity = rating);
                }
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting SyncPriorityMinimumSeverity from XML: " + exc.Message);
            }
        }

        private void SetSyncPriorityMinimumCveCountOption(XElement currentElement)
        {
            try
            {
                // Only non-negative integers are taken: "0" and "5" apply, while "-1" or "abc" are
                // ignored without a log entry.
                if (int.TryParse(currentElement.Value, out var count) && count >= 0)
                {
                    SyncPriorityMinimumCveCount = count;
                    ApplyLegacyPriority(_legacyPriorityCveIds, r => r.SyncPriorityMinimumCveCount = count);
                }
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting SyncPriorityMinimumCveCount from XML: " + exc.Message);
            }
        }

        /// <summary>
        /// The path is stored as written, with no trimming or checks, so an empty element gives an
        /// empty path.
        /// </summary>
        private void SetLocalContentRepository(XElement currentElement)
        {
            try
            {
                LocalContentRepository = currentElement.Value;
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting local content repository path: " + exc.Message);
            }
        }

        /// <summary>
        /// Same as LocalContentRepository: the raw element text, with no trimming or validation.
        /// </summary>
        private void SetAdditionalContentRepository(XElement currentElement)
        {
            try
            {
                AdditionalContentRepository = currentElement.Value;
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting additional content repository path: " + exc.Message);
            }
        }

        /// <summary>
        /// Boolean.Parse rules apply, and a failure leaves UseLocalContentRepositoryAsPrimarySource
        /// unchanged.
        /// </summary>
        private void SetUseLocalContentRepositoryFirst(XElement currentElement)
        {
            try
            {
                UseLocalContentRepositoryAsPrimarySource = Boolean.Parse(currentElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting SetUseLocalContentRepositoryFirst: " + exc.Message);
            }
        }

        /// <summary>
        /// The element text is stored untrimmed; whitespace is kept.
        /// </summary>
        private void SetLocalSdp(XElement currentElement)
        {
            try
            {
                LocalSdp = currentElement.Value;
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting the local SDP: " + exc.Message);
            }
        }

        /// <summary>
        /// The raw element text is stored as one string and is not split or checked here.
        /// </summary>
        private void SetCustomSupportedProducts(XElement currentElement)
        {
            try
            {
                CustomSupportedProducts = currentElement.Value;
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting custom supported products: " + exc.Message);
            }
        }

        #endregion
        #region ChocolateySettings
        /// <summary>
        /// Text other than true or false throws and is logged, and DeleteLocalContentFile keeps its
        /// value.
        /// </summary>
        private void SetDeleteLocalContentFile(XElement currentElement)
        {
            try
            {
                DeleteLocalContentFile = Boolean.Parse(currentElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting Delete Local Content File: " + exc.Message);
            }
        }

        /// <summary>
        /// Same boolean parsing and failure handling, applied to DisableSelfUpdate.
        /// </summary>
        private void SetDisableSelfUpdate(XElement currentElement)
        {
            try
            {
                DisableSelfUpdate = Boolean.Parse(currentElement.Value);
            }
            catch (Exception exc)
            {
                _log?.LogError("An error occurred while setting Disable SelfUpdate: " + exc.Message);
            }
        }
        #endregion
        #endregion
    }
}
