/*
 * Holds part of the settings model: it merges masked secrets back from saved settings, clamps
 * option values or reads them from the registry, resets and backfills cloud API URLs, and reloads
 * settings from disk. MergeSecretsFrom receives an edited copy in which omitted secrets hold a
 * sentinel string. It copies the real values over from the current settings only when that
 * secret's target, such as login, server or tenant, is unchanged. All checks run before any field
 * is written, so a failed merge leaves this object's secrets as they were. Several properties read
 * or write the registry through the shared static provider on every access instead of caching the
 * value.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using TallaLin.Implementations;
using PelbeFen;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia;
using TordeNia.Extensions;
using Enums = PelbeFen.Enums;
using evlaDex.Shared.Models;
using Newtonsoft.Json;
using TordeNia.WSUS;
using System.Reflection;
using IxnoVik;
using System.Linq;
using System.Windows.Forms;
using System.Security;
using LiteDB;
using TordeNia.Intune;
using System.Text.Json.Serialization;
using PelbeFen.Attributes;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using TorriLor;
using LiteDB.Engine;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Returns true only when every sentinel secret and every webhook with a missing URL or ID
        /// could be paired with a value from current; otherwise it returns false and lists labels
        /// of what could not be resolved.
        /// </summary>
        public bool MergeSecretsFrom(CoreSettings current, out IReadOnlyList<string> unresolvedSecretNames)
        {
            var unresolved = new List<string>();
            // The out parameter is bound to the same list that is filled below, so the caller sees
            // every label added later, and it gets an empty list even on the early null return.
            unresolvedSecretNames = unresolved;

            // Without current settings there is nothing to copy from, so the result is false with
            // no labels.
            if (current == null)
                return false;

            const string sentinel = "••••••••••••••••••••••••••••••••";
            // A null webhook list is treated as empty, so the webhook passes below do nothing for
            // it.
            var incomingWebhooks = NotificationWebhooks ?? new List<NotificationWebhook>();
            // Restores are queued as actions rather than run, so no field changes unless the whole
            // merge succeeds.
            var scalarSecretRestores = new List<Action>();

            // Proxy/SMTP login settings are not secrets. Only the corresponding passwords use the sentinel.
            AddRestoreIfTargetMatches(ProxyPassword == sentinel, "Proxy password", current,
                () => current.ProxyLogin == ProxyLogin,
                () => ProxyPassword = current.ProxyPassword,
                unresolved, scalarSecretRestores);

            // The SMTP password is kept only when the SMTP login is unchanged. The comparison is
            // exact and case-sensitive.
            AddRestoreIfTargetMatches(SmtpPassword == sentinel, "SMTP password", current,
                () => current.SmtpLogin == SmtpLogin,
                () => SmtpPassword = current.SmtpPassword,
                unresolved, scalarSecretRestores);

            // The OAuth secret is tied to both tenant and client IDs, compared ignoring case.
            // Changing either one leaves the secret unresolved.
            AddRestoreIfTargetMatches(OAuthClientSecret == sentinel, "SMTP OAuth client secret", current,
                () => SameTarget(OAuthTenantId, current.OAuthTenantId, StringComparison.OrdinalIgnoreCase) &&
                    SameTarget(OAuthClientId, current.OAuthClientId, StringComparison.OrdinalIgnoreCase),
                () => OAuthClientSecret = current.OAuthClientSecret,
                unresolved, scalarSecretRestores);

            // The SQL password is tied to server, database, connection method and username. A
            // change to any of them makes the user re-enter it.
            AddRestoreIfTargetMatches(SqlPassword == sentinel, "WSUS SQL password", current,
                () => SameTarget(SqlServerName, current.SqlServerName, StringComparison.OrdinalIgnoreCase) &&
                    SameTarget(SqlDatabase, current.SqlDatabase, StringComparison.OrdinalIgnoreCase) &&
                    SqlConnectionMethod == current.SqlConnectionMethod &&
                    SameTarget(SqlUsername, current.SqlUsername, StringComparison.OrdinalIgnoreCase),
                () => SqlPassword = current.SqlPassword,
                unresolved, scalarSecretRestores);

            AddRestoreIfTargetMatches(SmsPassword == sentinel, "ConfigMgr SMS password", current,
                () => SameTarget(SmsSid, current.SmsSid, StringComparison.OrdinalIgnoreCase) &&
                    SmsImpersonation == current.SmsImpersonation &&
                    SameTarget(SmsUsername, current.SmsUsername, StringComparison.OrdinalIgnoreCase),
                () => SmsPassword = current.SmsPassword,
                unresolved, scalarSecretRestores);

            // The site id is guarded by the same target as the SMS password, so both restore or
            // both fail together.
            AddRestoreIfTargetMatches(SmsSiteId == sentinel, "ConfigMgr SMS site id", current,
                () => SameTarget(SmsSid, current.SmsSid, StringComparison.OrdinalIgnoreCase) &&
                    SmsImpersonation == current.SmsImpersonation &&
                    SameTarget(SmsUsername, current.SmsUsername, StringComparison.OrdinalIgnoreCase),
                () => SmsSiteId = current.SmsSiteId,
                unresolved, scalarSecretRestores);

            // The scan password is restored only when both old and new settings use Credentials.
            // Switching the method reports it as unresolved.
            AddRestoreIfTargetMatches(ScanSccmPassword == sentinel, "ConfigMgr scan password", current,
                () => ScanSccmConnectionMethod == Enums.ScanSccmAuthMethod.Credentials &&
                    current.ScanSccmConnectionMethod == Enums.ScanSccmAuthMethod.Credentials &&
                    SameTarget(ScanSccmServerName, current.ScanSccmServerName, StringComparison.OrdinalIgnoreCase) &&
                    SameTarget(ScanSccmDatabaseName, current.ScanSccmDatabaseName, StringComparison.OrdinalIgnoreCase) &&
                    SameTarget(ScanSccmUsername, current.ScanSccmUsername, StringComparison.OrdinalIgnoreCase),
                () => ScanSccmPassword = current.ScanSccmPassword,
                unresolved, scalarSecretRestores);

            // Intune tenant client secrets are stored inside TenantAuth and are not first-class
            // CoreSettings properties. Preserve an omitted tenant only when its target still matches.
            foreach (var incomingTenant in IntuneTenants)
            {
                // Tenants are paired by Id. An incoming tenant with no current counterpart is
                // skipped without being reported, as is any tenant whose secret is not the
                // sentinel.
                var currentTenant = current.IntuneTenants.FirstOrDefault(tenant => tenant.Id == incomingTenant.Id);
                if (currentTenant == null || incomingTenant.AuthenticationSettings.ApplicationSecret != sentinel)
                    continue;

                // A sentinel secret whose app, authority or endpoints changed cannot be reused, so
                // it is reported by tenant name.
                if (!SameTenantSecretTarget(incomingTenant.AuthenticationSettings, currentTenant.AuthenticationSettings))
                {
                    unresolved.Add($"Intune tenant '{DescribeTenant(incomingTenant)}' application secret");
                    continue;
                }

                // The lambda captures this iteration's tenant pair, so each queued restore writes
                // its own tenant.
                scalarSecretRestores.Add(() =>
                {
                    incomingTenant.AuthenticationSettings.ApplicationSecret =
                        currentTenant.AuthenticationSettings.ApplicationSecret;
                });
            }

            // A scalar or tenant failure stops here, so the label list then holds only those
            // failures and no webhook labels.
            if (unresolved.Count > 0)
                return false;

            // Webhook URLs may legitimately be omitted. IDs identify persisted variants only;
            // they are not treated as secrets.
            var webhooksNeedingPreservation = incomingWebhooks
                .Where(webhook => webhook.ID == Guid.Empty || string.IsNullOrWhiteSpace(webhook.WebHook))
                .ToList();
            // Each pair maps an incoming webhook to the current webhook whose URL it will receive.
            var restoredWebhooks =
                new List<KeyValuePair<NotificationWebhook, NotificationWebhook>>();
            // Holds positions in current's list that are already owned by an incoming webhook, so
            // one current entry never backs two incoming ones.
            var claimedCurrentIndexes = new HashSet<int>();

            // If preservation is needed but no current webhooks exist, every such webhook is
            // reported.
            if (webhooksNeedingPreservation.Count > 0 && current.NotificationWebhooks == null)
            {
                unresolved.AddRange(webhooksNeedingPreservation.Select(DescribeWebhook));
                return false;
            }

            // Incoming webhook order is a UI artifact and must not be identity-critical.
            // Prefer a unique ID match, retain the original index for duplicate labels/URLs,
            // then use the only remaining earlier peer for legacy encrypted URLs.
            foreach (var incomingWebhook in incomingWebhooks
                .Where(webhook => webhook.ID != Guid.Empty &&
                    !string.IsNullOrWhiteSpace(webhook.WebHook)))
            {
                // First pass: fully specified webhooks with an ID that is unique among the
                // incoming ones reserve their current counterpart. A blank-URL entry then cannot
                // steal that counterpart.
                if (incomingWebhooks.Count(webhook => webhook.ID == incomingWebhook.ID) != 1)
                    continue;

                // The null guard is needed because this pass also runs when no webhook needs
                // preservation and current has none.
                var idMatches = (current.NotificationWebhooks ?? Enumerable.Empty<NotificationWebhook>())
                    .Select((webhook, index) => new { webhook, index })
                    .Where(match => match.webhook.ID == incomingWebhook.ID)
                    .ToList();
                // An ID that appears twice in current is ambiguous, so nothing is reserved for it.
                if (idMatches.Count == 1)
                    claimedCurrentIndexes.Add(idMatches[0].index);
            }

            var unmatchedWebhooks = new List<NotificationWebhook>();
            foreach (var incomingWebhook in webhooksNeedingPreservation)
            {
                // The ID must be unique among incoming webhooks. For example, two entries that
                // both have an empty ID give a count of 2 and fail at once.
                var idMatchCount = incomingWebhooks.Count(webhook => webhook.ID == incomingWebhook.ID);
                if (idMatchCount != 1)
                {
                    unresolved.Add(DescribeWebhook(incomingWebhook));
                    return false;
                }

                // The empty-ID test makes a webhook without an ID never match by ID, so it falls
                // through to the unmatched path.
                var matches = current.NotificationWebhooks
                    .Select((webhook, index) => new { webhook, index })
                    .Where(match => incomingWebhook.ID != Guid.Empty && match.webhook.ID == incomingWebhook.ID)
                    .ToList();

                // Duplicate IDs in current cannot be told apart, so the merge fails.
                if (matches.Count > 1)
                {
                    unresolved.Add(DescribeWebhook(incomingWebhook));
                    return false;
                }

                // Unmatched entries are resolved after the loop, once all claims are known.
                if (matches.Count == 0)
                {
                    unmatchedWebhooks.Add(incomingWebhook);
                    continue;
                }

                // Add returns false when the first pass or an earlier entry already claimed this
                // index, which would give one current URL to two webhooks.
                if (!claimedCurrentIndexes.Add(matches[0].index))
                {
                    unresolved.Add(DescribeWebhook(incomingWebhook));
                    return false;
                }

                restoredWebhooks.Add(new KeyValuePair<NotificationWebhook, NotificationWebhook>(
                    incomingWebhook, matches[0].webhook));
            }

            if (unmatchedWebhooks.Count > 0)
            {
                // Candidates are current webhooks that no incoming webhook has claimed.
                var remainingCurrentMatches = current.NotificationWebhooks
                    .Select((webhook, index) => new { webhook, index })
                    .Where(match => !claimedCurrentIndexes.Contains(match.index))
                    .ToList();
                // A pairing is made only when it is forced. For example, incoming [A with id1 and
                // a URL, B with an empty ID and no URL] against current [X id1, Y id2]: A claims
                // X, and B pairs with Y as the only remaining entry. With two unmatched or two
                // remaining entries the merge fails.
                if (unmatchedWebhooks.Count != 1 || remainingCurrentMatches.Count != 1)
                {
                    unresolved.AddRange(unmatchedWebhooks.Select(DescribeWebhook));
                    return false;
                }

                restoredWebhooks.Add(new KeyValuePair<NotificationWebhook, NotificationWebhook>(
                    unmatchedWebhooks[0], remainingCurrentMatches[0].webhook));
            }

            // The merge is now known to succeed, so the queued secrets are applied first and then
            // the webhook URLs are copied.
            foreach (var restore in scalarSecretRestores)
                restore();

            // Only the URL is copied. The incoming webhook keeps its own ID, label and position.
            foreach (var restored in restoredWebhooks)
                restored.Key.WebHook = restored.Value.WebHook;

            return true;
        }

        /// <summary>
        /// Either queues the restore, records the label, or does nothing when the field does not
        /// hold the sentinel.
        /// </summary>
        private static void AddRestoreIfTargetMatches(bool shouldRestore, string secretName, CoreSettings current,
            Func<bool> targetMatches, Action restore, List<string> unresolvedLabels,
            List<Action> scalarSecretRestores)
        {
            if (!shouldRestore)
                return;

            // targetMatches is evaluated here during validation, before any restore runs, so it
            // sees the unmodified incoming values.
            if (current == null || !targetMatches())
            {
                unresolvedLabels.Add(secretName);
                return;
            }

            scalarSecretRestores.Add(restore);
        }

        /// <summary>
        /// Compares the stable components of a secret's target identity, treating null as empty.
        /// Paired properties should be compared together by callers so changing either part
        /// prevents replay. Values are not trimmed, so a changed target never becomes a match.
        /// </summary>
        private static bool SameTarget(string incoming, string current,
            StringComparison comparison = StringComparison.Ordinal)
        {
            // For example, null against "" matches, while "db " against "db" does not.
            return string.Equals(incoming ?? string.Empty, current ?? string.Empty, comparison);
        }

        /// <summary>
        /// Intune targets are identified by app ID together with the authority,
        /// authentication/login endpoint and Graph endpoint, since these change the actual
        /// service or audience.
        /// </summary>
        private static bool SameTenantSecretTarget(TenantAuth incoming, TenantAuth current)
        {
            // A missing TenantAuth on either side counts as a different target.
            return incoming != null && current != null &&
                SameTarget(incoming.ApplicationId, current.ApplicationId, StringComparison.OrdinalIgnoreCase) &&
                SameTarget(incoming.Authority, current.Authority, StringComparison.OrdinalIgnoreCase) &&
                SameTarget(incoming.AuthenticationUrl, current.AuthenticationUrl, StringComparison.OrdinalIgnoreCase) &&
                SameTarget(incoming.GraphBaseUrl, current.GraphBaseUrl, StringComparison.OrdinalIgnoreCase);
        }

        private static string DescribeTenant(Tenant tenant)
        {
            // Falls back from friendly name to tenant Id, and to "unknown" when the tenant itself
            // is null.
            return string.IsNullOrWhiteSpace(tenant?.AuthenticationSettings?.FriendlyName)
                ? tenant?.Id.ToString() ?? "unknown"
                : tenant.AuthenticationSettings.FriendlyName;
        }

        private static string DescribeWebhook(NotificationWebhook webhook)
        {
            // Gives a fixed label for blank labels so the unresolved list never holds empty
            // entries.
            return string.IsNullOrWhiteSpace(webhook?.Label)
                ? "(unnamed webhook)"
                : webhook.Label;
        }
        #region Tool settings
        #region General Options

        public int LogMaxSize
        {
            get { return _logMaxSize; }
            set
            {
                // The value is clamped to the range from 1 up to the registry limit. For example,
                // 0 becomes 1 and a value above the limit becomes the limit. Math.Max is applied
                // last, so the result is at least 1 even if the limit is lower.
                _logMaxSize = Math.Max(Math.Min(value, LogMaxSizeLimit), 1);
            }
        }

        public int LogMaxCount
        {
            get { return _logMaxCount; }
            set
            {
                // Same clamp as LogMaxSize, but with a floor of 2. For example, 1 becomes 2.
                _logMaxCount = Math.Max(Math.Min(value, LogMaxCountLimit), 2);
            }
        }

        /// <summary>
        /// Each read queries the registry, so a changed limit applies on the next set without a
        /// restart.
        /// </summary>
        public int LogMaxSizeLimit => ReadLogLimitFromRegistry("MaxLogSize");
        public int LogMaxCountLimit => ReadLogLimitFromRegistry("MaxLogCount");

        private int ReadLogLimitFromRegistry(string registryValueName)
        {
            var raw = _velverenRegistryProvider.GetRegistryValueOrDefault(registryValueName, DefaultLogLimit.ToString());
            // A value that is missing, not numeric or below DefaultLogLimit falls back to
            // DefaultLogLimit, so the limit never drops under the default.
            return int.TryParse(raw, out var n) && n >= DefaultLogLimit ? n : DefaultLogLimit;
        }

        public bool DeleteUnneededUpdateFiles { get; set; } = false;

        public int WsusPublishingConcurrency { get; set; } = 2;

        public int TotalCatalogCVECount { get; set; }
        public int TotalCVECount { get; set; }
        public int TotalWsusCVECount { get; set; }

        /// <summary>
        /// Sets the SCCM connection type.
        /// </summary>
        public Enums.ScanSccmAuthMethod ScanSccmConnectionMethod { get; set; }

        /// <summary>
        /// Server and database names are required for any method. Service needs nothing more,
        /// Credentials also needs username and password, and any other method counts as incomplete.
        /// </summary>
        public bool HasCompleteScanSccmConnectionSettings()
        {
            if (string.IsNullOrWhiteSpace(ScanSccmServerName) ||
                string.IsNullOrWhiteSpace(ScanSccmDatabaseName))
            {
                return false;
            }

            if (ScanSccmConnectionMethod == Enums.ScanSccmAuthMethod.Service)
                return true;

            return ScanSccmConnectionMethod == Enums.ScanSccmAuthMethod.Credentials &&
                !string.IsNullOrWhiteSpace(ScanSccmUsername) &&
                !string.IsNullOrWhiteSpace(ScanSccmPassword);
        }

        /// <summary>
        /// Automatically enroll updates not on WSUS based on SCCM
        /// </summary>
        public bool AutoEnrollUpdatesBasedOnSCCM
        {
            get; set;
        }

        /// <summary>
        /// Automatically enroll applications not in admin console based on SCCM
        /// </summary>
        public bool AutoEnrollApplicationsBasedOnSCCM { get; set; }

        /// <summary>
        /// Automatically enroll updates under threshold as metadata only
        /// </summary>
        public bool AutoEnrollUnderThresholdAsMetadataOnly { get; set; }

        public int DelayAppUpgrade { get; set; } = 0;

        public bool RemoveAdminCategoriesFromRetainedApps { get; set; }

        public bool RemoveAppVersion { get; set; } = false;

        public bool EnableSccmApplications { get; set; }

        public bool SmsImpersonation { get; set; }


        public PelbeFen.Enums.PackageUpdateOptions PackageUpdateOption { get; set; }

        public string SmsSiteId
        {
            get
            {
                return _smsSiteId;
            }
            set
            {
                // null and "" count as equal, so clearing an already-empty site id does not
                // re-encrypt. SmsSiteIdEncrypted is refreshed only on a real change.
                if ((_smsSiteId ?? "") != (value ?? ""))
                {
                    _smsSiteId = value;
                    // The encrypted copy follows the plain value through this setter. Assigning
                    // SmsSiteIdEncrypted directly can make the two differ.
                    SmsSiteIdEncrypted = EncryptPassword(_smsSiteId);
                }
            }
        }
        public string SmsSiteIdEncrypted { get; set; }

        /// <summary>
        /// The option collection id will set a Billing Collection ID to the created Packages.
        /// </summary>
        public string SmsBillingCollectionId { get; set; }

        public bool MoveApplications { get; set; }

        public bool EnableAppRetention { get; set; }
        public int AppRetentionRange { get; set; } = 5;

        public bool AppRetentionDeleteDeployments { get; set; }

        public bool RetainIntuneEncryptionInfo { get; set; }

        public int GraphItemsPerPage
        {
            get
            {
                // The clamp applies on read only. The raw stored value is kept, so an out-of-range
                // value set earlier still reads back as the nearest bound.
                if (_graphItemsPerPage < GraphItemsPerPageMin) return GraphItemsPerPageMin;
                if (_graphItemsPerPage > GraphItemsPerPageMax) return GraphItemsPerPageMax;
                return _graphItemsPerPage;
            }
            set { _graphItemsPerPage = value; }
        }

        public Enums.ProxyMethods ProxyMethod
        {
            get { return _proxyMethod; }
            set
            {
                // Undefined enum values, such as a number cast to the enum, are dropped silently
                // and the previous method stays.
                if (Enum.IsDefined(typeof(Enums.ProxyMethods), value))
                    _proxyMethod = value;
            }
        }

        public string ProxyUrl
        {
            get { return _proxyUrl; }
            set { _proxyUrl = value; }
        }

        public int ProxyPort
        {
            get { return _proxyPort; }
            // The port is clamped to 0 through 65535. For example, 70000 becomes 65535 and -1
            // becomes 0.
            set { _proxyPort = Math.Min(Math.Max(0, value), 65535); }
        }

        public string ProxyLogin
        {
            get { return _proxyLogin; }
            set { _proxyLogin = value; }
        }

        public string ProxyPassword
        {
            get => _proxyPassword;
            set => _proxyPassword = value;
        }

        public bool _useExistingAppRegistration { get; set; }

        public bool UseExistingAppRegistration
        {
            get { return _useExistingAppRegistration; }
            set { _useExistingAppRegistration = value; }
        }

        public string SelectedExistingAppRegistration
        {
            get { return _selectedExistingAppRegistration; }
            set { _selectedExistingAppRegistration = value; }
        }

        public string OAuthCertificateThumbprint
        {
            get { return _oAuthCertificateThumbprint; }
            set { _oAuthCertificateThumbprint = value; }
        }

        public string OAuthCertificateStoreName
        {
            get { return _oAuthCertificateStoreName; }
            set { _oAuthCertificateStoreName = value; }
        }

        public bool _useOAuthCertificateAuth { get; set; }

        public bool UseOAuthCertificateAuth
        {
            get { return _useOAuthCertificateAuth; }
            set { _useOAuthCertificateAuth = value; }
        }

        public string OAuthClientId
        {
            get { return _oAuthClientId; }
            set { _oAuthClientId = value; }
        }

        public string OAuthClientSecret
        {
            get
            {
                return _oAuthClientSecret;
            }
            set
            {
                _oAuthClientSecret = value;
            }
        }

        public string OAuthTenantId
        {
            get { return _oAuthTenantId; }
            set { _oAuthTenantId = value; }
        }

        public bool SendEmailReport
        {
            get { return _sendEmailReport; }
            set { _sendEmailReport = value; }
        }

        public string SmtpSender
        {
            get { return _smtpSender; }
            set { _smtpSender = value; }
        }

        public string SmtpRecipients
        {
            get { return _smtpRecipients; }
            set { _smtpRecipients = value; }
        }

        public string SmtpCCRecipients
        {
            get { return _smtpCCRecipients; }
            set { _smtpCCRecipients = value; }
        }

        public string SmtpServer
        {
            get { return _smtpServer; }
            set { _smtpServer = value; }
        }

        public int SmtpPort
        {
            get { return _smtpPort; }
            set { _smtpPort = value; }
        }

        public bool SmtpUseTLS
        {
            get { return _smtpUseTLS; }
            set { _smtpUseTLS = value; }
        }

        public Enums.SmtpAuthenticationMethod SmtpAuthMethod { get; set; }

        public string SmtpLogin
        {
            get { return _smtpLogin; }
            set { _smtpLogin = value; }
        }

        public string SmtpPassword
        {
            get
            {
                return _smtpPassword;
            }

            set
            {
                _smtpPassword = value;
            }
        }

        public bool NoEmailForManualSync { get; set; }

        public bool UseModernEmailReport
        {
            get { return _useModernEmailReport; }
            set { _useModernEmailReport = value; }
        }


        public bool WebhookNotifications { get; set; } = false;

        public bool DeleteLocalContentFile { get; set; } = false;


        public bool DisableSelfUpdate { get; set; } = false;

        public bool DisableSccmFeature { get; set; } = false;
        public bool DisableWsusFeature { get; set; } = false;
        public bool DisableIntuneFeature { get; set; } = false;

        public bool ShowUpdates { get; set; } = false;

        public bool UseLocalContentRepositoryAsPrimarySource { get; set; }
        public bool UseSystemAccount { get; set; }

        public bool AllowPreviewBuilds
        {
            get; set;
        }
        public int DotNetFrameworkVersion
        {
            get
            {
                try
                {
                    // This reads the .NET Framework 4 Release value under the local machine key,
                    // with "0" used when the value is absent.
                    return int.Parse(new Registry(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full").GetRegistryValueOrDefault("Release", "0", Enums.RegistryBaseKey.LocalMachine));
                }
                catch (Exception)
                {
                    // Any read or parse failure yields 0 instead of throwing from a property
                    // getter.
                    return 0;
                }
            }
        }
        public static int ConfigApiPort
        {
            get
            {
                var raw = _velverenRegistryProvider.GetRegistryValue("ConfigApiPort");
                // A missing, non-numeric, zero or negative value returns DefaultConfigApiPort.
                return int.TryParse(raw, out var port) && port > 0 ? port : DefaultConfigApiPort;
            }
            set
            {
                // The value is written without validation, so storing 0 or a negative number later
                // reads back as the default port.
                _velverenRegistryProvider.SetRegistryValue("ConfigApiPort", value.ToString());
            }
        }

        public static bool IsConfigApiPortConfigured
        {
            get
            {
                var raw = _velverenRegistryProvider.GetRegistryValue("ConfigApiPort");
                // This uses the same test as ConfigApiPort's getter, so it reports whether that
                // getter is returning a stored port rather than the default.
                return int.TryParse(raw, out var port) && port > 0;
            }
        }

        public void ClearCloudConfiguration()
        {
            CustomerId = string.Empty;
            PublicKey1 = string.Empty;
            PublicKey2 = string.Empty;
            ConnectionName = string.Empty;
            MigrationEnabled = false;
            // Every API base URL, including Geo, is reset to this default.
            // BackfillMissingCloudApiBaseUrls treats this default as missing.
            CloudBaseUrl = "https://portal.cloud.example";
            CatalogApiBaseUrl = CloudBaseUrl;
            GeoApiBaseUrl = CloudBaseUrl;
            MigrationApiBaseUrl = CloudBaseUrl;
            SettingsApiBaseUrl = CloudBaseUrl;
            StorageApiBaseUrl = CloudBaseUrl;
            StorageUploadApiBaseUrl = CloudBaseUrl;
            UsersApiBaseUrl = CloudBaseUrl;
            CustomUpdatableApplications.Clear();
            CustomInstallableApplications.Clear();
            WinGetInstallableApplications.Clear();

            // Only tenants that have at least one enabled custom or WinGet entry get their four
            // lists cleared.
            if (IntuneTenants.Any(t => t.EnabledCustomApplications.Any() || t.EnabledCustomUpdates.Any() || t.EnabledWinGetApplications.Any() || t.EnabledWinGetUpdates.Any()))
            {
                foreach (var tenant in IntuneTenants.Where(t => t.EnabledCustomApplications.Any() || t.EnabledCustomUpdates.Any() || t.EnabledWinGetApplications.Any() || t.EnabledWinGetUpdates.Any()))
                {
                    tenant.EnabledCustomApplications.Clear();
                    tenant.EnabledCustomUpdates.Clear();
                    tenant.EnabledWinGetApplications.Clear();
                    tenant.EnabledWinGetUpdates.Clear();
                }
            }
        }

        /// <summary>
        /// <em>Cloud mode</em> Backfills the cloud API base URLs that are missing from <c>settings.xml</c>
        /// with a cloud located in the <em>same region</em> as the URLs that <b>are</b> present. If the
        /// present URLs do not all share a single host, a debug message is logged and the missing settings stay unchanged.
        /// </summary>
        /// <returns>The setting names that were missing and were backfilled, for the startup log. Empty when nothing could or needed to be backfilled.</returns>
        public IReadOnlyList<string> BackfillMissingCloudApiBaseUrls()
        {
            var backfilled = new List<string>();

            // No cloud configured, so there is nothing to infer a region from and the blank URLs are the correct end state.
            if (!IsCloudConfigured())
                return backfilled;

            // GeoApiBaseUrl is not in this set, so it is neither used to infer the region nor
            // backfilled.
            var urlsByPropertyName = new Dictionary<string, string>
            {
                [nameof(UsersApiBaseUrl)] = UsersApiBaseUrl,
                [nameof(CatalogApiBaseUrl)] = CatalogApiBaseUrl,
                [nameof(SettingsApiBaseUrl)] = SettingsApiBaseUrl,
                [nameof(StorageApiBaseUrl)] = StorageApiBaseUrl,
                [nameof(StorageUploadApiBaseUrl)] = StorageUploadApiBaseUrl,
                [nameof(MigrationApiBaseUrl)] = MigrationApiBaseUrl,
            };

            // URLs count as present when they are non-blank and not the default. Trailing slashes
            // are trimmed and duplicates are compared ignoring case, so a URL with and without a
            // final slash counts as one.
            var presentRegionalUrls = urlsByPropertyName.Values
                .Where(url => !string.IsNullOrWhiteSpace(url) &&
                              !url.Equals("https://portal.cloud.example", StringComparison.InvariantCultureIgnoreCase))
                .Select(url => url.TrimEnd('/'))
                .Distinct(StringComparer.InvariantCultureIgnoreCase)
                .ToList();

            // If every URL is blank or default, there is no region to copy.
            if (presentRegionalUrls.Count == 0)
                return backfilled;

            // The whole trimmed URL is compared, so the same host with different paths also counts
            // as more than one.
            if (presentRegionalUrls.Count > 1)
            {
                _log?.LogDebug($"Cloud API base URLs resolve to more than one host ({string.Join(", ", presentRegionalUrls)}); leaving them unchanged because the region cannot be inferred safely.");
                return backfilled;
            }

            // Present URLs stay as they are. Only blank or default entries below receive the
            // trimmed region URL.
            var regionUrl = presentRegionalUrls[0];
            foreach (var entry in urlsByPropertyName)
            {
                // Same test as the filter above, so exactly the entries that supplied no region
                // are rewritten.
                if (!string.IsNullOrWhiteSpace(entry.Value) &&
                    !entry.Value.Equals("https://portal.cloud.example", StringComparison.InvariantCultureIgnoreCase))
                {
                    continue;
                }

                switch (entry.Key)
                {
                    case nameof(UsersApiBaseUrl): UsersApiBaseUrl = regionUrl; break;
                    case nameof(CatalogApiBaseUrl): CatalogApiBaseUrl = regionUrl; break;
                    case nameof(SettingsApiBaseUrl): SettingsApiBaseUrl = regionUrl; break;
                    case nameof(StorageApiBaseUrl): StorageApiBaseUrl = regionUrl; break;
                    case nameof(StorageUploadApiBaseUrl): StorageUploadApiBaseUrl = regionUrl; break;
                    case nameof(MigrationApiBaseUrl): MigrationApiBaseUrl = regionUrl; break;
                }

                // The dictionary key is the property name, so the returned list names the settings
                // that were filled.
                backfilled.Add(entry.Key);
            }

            if (backfilled.Count > 0)
                _log?.LogDebug($"Cloud API base URLs missing from settings.xml were set to the region URL {regionUrl}: {string.Join(", ", backfilled)}.");

            return backfilled;
        }

        public bool MigrationEnabled { get; set; }
        public static string KeyProvider
        {
            get
            {
                // When the registry has no value, a fixed provider name is returned. Nothing is
                // written back.
                return _velverenRegistryProvider.GetRegistryValueOrDefault("KeyProvider", "Microsoft Platform Crypto Provider");
            }
            set
            {
                _velverenRegistryProvider.SetRegistryValue("KeyProvider", value);
            }
        }



        public bool CloudConnectionAutoCleared { get; set; } = false;


        #endregion

        #endregion tool

        #region Xml serializign Extesnions

        /// <summary>
        /// Reloads user configuration from disk. This is instead of having a singleton.
        /// </summary>
        public void Reload()
        {
            // When the file is missing, the settings already in memory are left untouched instead
            // of being reset.
            if (File.Exists(SettingsPath))
            {
                LoadSettings();
            }
            else
            {
                _log?.LogWarning("Settings file doesn't exist. The default settings will be used.");
            }
        }

        /// <summary>
        /// The found child element, or null, is returned through ref. The result says whether the
        /// caller should read that setting, for example false when the root has no element of that
        /// name.
        /// </summary>
        private bool SettingShouldProcess(ref XElement settingElement, string elementName, XElement rootElement)
        {
            settingElement = rootElement.Element(elementName);
            return settingElement != null;
        }
        #endregion
    }


}
