using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using AlroRex.Notifications;
using TallaLin.Implementations;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;

namespace AlroRex.Settings;

using velveren.Logger.Extensions;

/// <summary>
/// The CoreSettings class inherits from the Model base class and represents the main settings for the RallaTix Core.
/// It contains several properties that define the behavior of the RallaTix Core.
/// </summary>
public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
{
    #region Various

    /// <summary>
    /// Copies every sentinel-redacted secret in this settings snapshot from
    /// <paramref name="current"/>. Returns false when any redacted secret
    /// cannot be matched safely; nothing is changed in that case.
    /// </summary>
    public bool MergeSecretsFrom(CoreSettings? current, out IReadOnlyList<string> unresolvedSecretNames)
    {
        var unresolved = new List<string>();
        // The out list is the same instance that collects names, so the caller sees every name
        // added before any early return. A null current returns false with an empty list.
        unresolvedSecretNames = unresolved;
        if (current is null)
        {
            return false;
        }

        const string sentinel = "••••••••••••••••••••••••••••••••";
        var incomingWebhooks = NotificationWebhooks ?? [];
        var scalarSecretRestores = new List<Action>();
        // Each secret is restored only when the connection target it belongs to is unchanged. A
        // password kept after the server or login was edited would be sent to the new target.
        // Hosts are compared ignoring case, while logins and user names are compared exactly.
        AddRestoreIfTargetMatches(
            ProxyPassword == sentinel,
            "Proxy password",
            current,
            () => current.ProxyMethod == ProxyMethod
                && SameTarget(current.ProxyUrl ?? string.Empty, ProxyUrl ?? string.Empty)
                && current.ProxyPort == ProxyPort
                && SameTarget(current.ProxyLogin ?? string.Empty, ProxyLogin ?? string.Empty),
            () => ProxyPassword = current.ProxyPassword,
            unresolved,
            scalarSecretRestores);
        AddRestoreIfTargetMatches(
            SmtpPassword == sentinel,
            "SMTP password",
            current,
            () => SameTarget(current.SmtpServer ?? string.Empty, SmtpServer ?? string.Empty, StringComparison.OrdinalIgnoreCase)
                && current.SmtpPort == SmtpPort
                && SameTarget(current.SmtpLogin ?? string.Empty, SmtpLogin ?? string.Empty),
            () => SmtpPassword = current.SmtpPassword,
            unresolved,
            scalarSecretRestores);
        AddRestoreIfTargetMatches(
            OAuthClientSecret == sentinel,
            "SMTP OAuth client secret",
            current,
            () => SameTarget(current.OAuthTenantId ?? string.Empty, OAuthTenantId ?? string.Empty, StringComparison.OrdinalIgnoreCase)
                && SameTarget(current.OAuthClientId ?? string.Empty, OAuthClientId ?? string.Empty, StringComparison.OrdinalIgnoreCase),
            () => OAuthClientSecret = current.OAuthClientSecret,
            unresolved,
            scalarSecretRestores);
        AddRestoreIfTargetMatches(
            SqlPassword == sentinel,
            "WSUS SQL password",
            current,
            () => current.UseSystemAccount == UseSystemAccount
                && SameTarget(current.SqlLogin ?? string.Empty, SqlLogin ?? string.Empty),
            () => SqlPassword = current.SqlPassword,
            unresolved,
            scalarSecretRestores);
        AddRestoreIfTargetMatches(
            SmsPassword == sentinel,
            "ConfigMgr SMS password",
            current,
            () => SameTarget(current.SmsProviderName ?? string.Empty, SmsProviderName ?? string.Empty, StringComparison.OrdinalIgnoreCase)
                && current.SmsImpersonation == SmsImpersonation
                && SameTarget(current.SmsLogin ?? string.Empty, SmsLogin ?? string.Empty),
            () => SmsPassword = current.SmsPassword,
            unresolved,
            scalarSecretRestores);
        // The site id is matched on the provider only, so changing the connection method or user
        // keeps it.
        AddRestoreIfTargetMatches(
            SmsSiteId == sentinel,
            "ConfigMgr SMS site id",
            current,
            () => SameTarget(current.SmsProviderName ?? string.Empty, SmsProviderName ?? string.Empty, StringComparison.OrdinalIgnoreCase),
            () => SmsSiteId = current.SmsSiteId,
            unresolved,
            scalarSecretRestores);
        AddRestoreIfTargetMatches(
            ScanSccmPassword == sentinel,
            "ConfigMgr scan password",
            current,
            () => SameTarget(current.ScanSccmServerName ?? string.Empty, ScanSccmServerName ?? string.Empty, StringComparison.OrdinalIgnoreCase)
                && SameTarget(current.ScanSccmDatabaseName ?? string.Empty, ScanSccmDatabaseName ?? string.Empty, StringComparison.OrdinalIgnoreCase)
                && current.ScanSccmConnectionMethod == ScanSccmConnectionMethod
                && SameTarget(current.ScanSccmUsername ?? string.Empty, ScanSccmUsername ?? string.Empty),
            () => ScanSccmPassword = current.ScanSccmPassword,
            unresolved,
            scalarSecretRestores);

        // Tenants are paired by Id. Only a paired tenant whose application secret is the sentinel
        // is considered, and all others are passed over.
        foreach (var incomingTenant in IntuneTenants)
        {
            var currentTenant = current.IntuneTenants.FirstOrDefault(t => t.Id == incomingTenant.Id);
            if (currentTenant is null || incomingTenant.AuthenticationSettings.ApplicationSecret != sentinel)
            {
                continue;
            }

            // The secret is copied only when the application id, the normalized authority, the
            // authentication URL and the Graph URL all match. Otherwise it could be sent to a
            // different app registration.
            if (!SameTenantSecretTarget(incomingTenant.AuthenticationSettings, currentTenant.AuthenticationSettings))
            {
                unresolved.Add($"Intune tenant '{DescribeTenant(incomingTenant)}' application secret");
                continue;
            }

            // The foreach variable is fresh on each iteration, so each staged lambda writes to its
            // own tenant and not to the last one in the list.
            scalarSecretRestores.Add(() => incomingTenant.AuthenticationSettings.ApplicationSecret
                = currentTenant.AuthenticationSettings.ApplicationSecret);
        }

        // Scalar and tenant mismatches stop the merge here, before any webhook is looked at.
        // Nothing staged so far has run yet.
        if (unresolved.Count > 0)
        {
            return false;
        }

        // Restores are staged so no part of the document changes unless all are safe.
        var redactedWebhooks = incomingWebhooks
            .Where(w => w.WebHook == sentinel)
            .ToList();
        var webhookRestores = new List<KeyValuePair<NotificationWebhook, NotificationWebhook>>();
        var claimedCurrentIndexes = new HashSet<int>();

        // Redacted incoming webhooks need a current list to take their URLs from. Without one,
        // every redacted webhook is reported.
        if (redactedWebhooks.Count > 0 && current.NotificationWebhooks is null)
        {
            unresolved.AddRange(redactedWebhooks.Select(DescribeWebhook));
            return false;
        }

        // This pass runs before the label matching below. When exactly one incoming webhook holds
        // the sentinel and exactly one current webhook has that same URL, the current index is
        // claimed here. A claimed index cannot be matched again by label or chosen as the
        // fallback.
        foreach (var incomingWebhook in incomingWebhooks.Where(w => w.WebHook == sentinel))
        {
            if (incomingWebhooks.Count(w => w.WebHook == incomingWebhook.WebHook) == 1)
            {
                var sameUrl = current.NotificationWebhooks!
                    .Select((webhook, index) => new { Webhook = webhook, Index = index })
                    .Where(candidate => candidate.Webhook.WebHook == incomingWebhook.WebHook)
                    .ToList();
                if (sameUrl.Count == 1)
                {
                    claimedCurrentIndexes.Add(sameUrl[0].Index);
                }
            }
        }

        var unmatchedRedactedWebhooks = new List<NotificationWebhook>();
        foreach (var incomingWebhook in redactedWebhooks)
        {
            // The label is the pairing key, so it must be unique among all incoming webhooks,
            // redacted or not. The first redacted webhook that fails any check below ends the
            // merge, and only that one is named.
            var duplicateIncomingLabels = incomingWebhooks.Count(w => w.Label == incomingWebhook.Label);
            if (duplicateIncomingLabels != 1)
            {
                unresolved.Add(DescribeWebhook(incomingWebhook));
                return false;
            }

            var matches = current.NotificationWebhooks!
                .Select((webhook, index) => new { Webhook = webhook, Index = index })
                .Where(candidate => candidate.Webhook.Label == incomingWebhook.Label)
                .ToList();
            // Two current webhooks with this label make the pairing ambiguous, so the merge fails
            // rather than picking one.
            if (matches.Count > 1)
            {
                unresolved.Add(DescribeWebhook(incomingWebhook));
                return false;
            }
            // No current webhook has this label, for example because it was renamed. Such webhooks
            // go to the single-candidate fallback below.
            if (matches.Count == 0)
            {
                unmatchedRedactedWebhooks.Add(incomingWebhook);
                continue;
            }
            // Add returns false when the current entry is already claimed. This stops one current
            // webhook from supplying the URL for two incoming ones.
            if (!claimedCurrentIndexes.Add(matches[0].Index))
            {
                unresolved.Add(DescribeWebhook(incomingWebhook));
                return false;
            }
            webhookRestores.Add(new KeyValuePair<NotificationWebhook, NotificationWebhook>(
                incomingWebhook,
                matches[0].Webhook));
        }

        if (unmatchedRedactedWebhooks.Count > 0)
        {
            var unclaimedCurrentMatches = current.NotificationWebhooks!
                .Select((webhook, index) => new { Webhook = webhook, Index = index })
                .Where(candidate => candidate.Webhook.WebHook == sentinel
                    && !claimedCurrentIndexes.Contains(candidate.Index))
                .ToList();
            // The fallback pairs only one with one: exactly one unmatched redacted webhook and
            // exactly one unclaimed current webhook whose URL is the sentinel. For example, two
            // renamed webhooks give a count of 2, and both are reported.
            if (unmatchedRedactedWebhooks.Count != 1 || unclaimedCurrentMatches.Count != 1)
            {
                unresolved.AddRange(unmatchedRedactedWebhooks.Select(DescribeWebhook));
                return false;
            }
            webhookRestores.Add(new KeyValuePair<NotificationWebhook, NotificationWebhook>(
                unmatchedRedactedWebhooks[0],
                unclaimedCurrentMatches[0].Webhook));
        }

        // This point is reached only when every scalar, tenant and webhook check has passed. The
        // staged restores are applied here together.
        foreach (var restore in scalarSecretRestores)
        {
            restore();
        }
        foreach (var restore in webhookRestores)
        {
            restore.Key.WebHook = restore.Value.WebHook;
        }
        return true;
    }

    /// <summary>
    /// The target check runs only for a redacted secret. A match stages the restore without running
    /// it, and a mismatch records the secret's name.
    /// </summary>
    private static void AddRestoreIfTargetMatches(
        bool shouldRestore,
        string secretName,
        CoreSettings? current,
        Func<bool> targetMatches,
        Action restore,
        List<string> unresolvedLabels,
        List<Action> scalarSecretRestores)
    {
        if (shouldRestore)
        {
            if (current is null || !targetMatches())
            {
                unresolvedLabels.Add(secretName);
                return;
            }
            scalarSecretRestores.Add(restore);
        }
    }

    /// <summary>
    /// Null and empty are treated as equal, so an unset value matches "". The default comparison is
    /// ordinal and case-sensitive.
    /// </summary>
    private static bool SameTarget(string? incoming, string? current, StringComparison comparison = StringComparison.Ordinal)
        => string.Equals(incoming ?? string.Empty, current ?? string.Empty, comparison);

    private static bool SameTenantSecretTarget(TenantAuth? incoming, TenantAuth? current)
        => incoming is not null
            && current is not null
            && SameTarget(incoming.ApplicationId, current.ApplicationId, StringComparison.OrdinalIgnoreCase)
            // Authorities are compared after normalization.
            && SameAuthorityTarget(incoming.Authority, current.Authority)
            && SameTarget(incoming.AuthenticationUrl, current.AuthenticationUrl, StringComparison.OrdinalIgnoreCase)
            && SameTarget(incoming.GraphBaseUrl, current.GraphBaseUrl, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Both authorities go through the same normalization before an ignore-case comparison, so
    /// differently written forms of one authority match.
    /// </summary>
    private static bool SameAuthorityTarget(string? incoming, string? current)
        => SameTarget(
            OAuthAuthorityHelper.NormalizeAuthority(incoming),
            OAuthAuthorityHelper.NormalizeAuthority(current),
            StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// When the friendly name is blank the tenant Id is used, so every unresolved tenant still gets
    /// a name in the list.
    /// </summary>
    private static string DescribeTenant(Tenant tenant)
        => string.IsNullOrWhiteSpace(tenant?.AuthenticationSettings?.FriendlyName)
            ? tenant?.Id.ToString() ?? "unknown"
            : tenant.AuthenticationSettings.FriendlyName;

    /// <summary>
    /// A blank label is shown as a fixed placeholder, so unnamed webhooks cannot be told apart in
    /// the unresolved list.
    /// </summary>
    private static string DescribeWebhook(NotificationWebhook webhook)
        => string.IsNullOrWhiteSpace(webhook?.Label) ? "(unnamed webhook)" : webhook.Label;

    #endregion Various

    #region Logging
    /// <summary>
    /// Gets or Sets the maximum size for log files.
    /// </summary>
    public int LogMaxSize
    {
        get => _logMaxSize;
        set
        {
            var maxLimit = LogMaxSizeLimit;
            // The value is clamped to the range [1, LogMaxSizeLimit], and the limit is read from
            // the registry on every set. For example, 0 gives 1 and anything above the limit gives
            // the limit. The getter does not clamp again, so a limit lowered later leaves the
            // stored value as it is.
            _logMaxSize = Math.Max(Math.Min(value, maxLimit), 1);
        }
    }

    /// <summary>
    /// Gets or Sets the maximum count of log files that can be kept.
    /// </summary>
    public int LogMaxCount
    {
        get => _logMaxCount;
        set
        {
            var maxLimit = LogMaxCountLimit;
            // The same clamp applies here with a floor of 2. A value of 1 or less is stored as 2.
            _logMaxCount = Math.Max(Math.Min(value, maxLimit), 2);
        }
    }

    /// <summary>
    /// The lowest severity the settings program writes to its log.
    /// </summary>
    public VellaRix.Logger.Severity MinimumSeverity { get; set; } = VellaRix.Logger.Severity.Debug;

    /// <summary>
    /// Gets the maximum limit for log size retrieved from the registry.
    /// </summary>
    public int LogMaxSizeLimit => ReadLogLimitFromRegistry("MaxLogSize");

    /// <summary>
    /// Gets the maximum limit for log count retrieved from the registry.
    /// </summary>
    public int LogMaxCountLimit => ReadLogLimitFromRegistry("MaxLogCount");

    /// <summary>
    /// Reads a log limit from the registry. Values that are not numbers or
    /// are below the default limit fall back to the default limit.
    /// </summary>
    private int ReadLogLimitFromRegistry(string registryValueName)
    {
        var configuredValue = _velverenRegistryProvider.GetRegistryValueOrDefault(
            registryValueName,
            DefaultLogLimit.ToString());
        // A registry value that is missing, not a number, or below DefaultLogLimit gives
        // DefaultLogLimit. This means the limit can never drop below the default.
        return int.TryParse(configuredValue, out var limit) && limit >= DefaultLogLimit
            ? limit
            : DefaultLogLimit;
    }

    /// <summary>
    /// Gets or Sets whether unneeded update files should be deleted.
    /// </summary>
    public bool DeleteUnneededUpdateFiles { get; set; }

    /// <summary>
    /// Maximum number of simultaneous WSUS update publications.
    /// </summary>
    public int WsusPublishingConcurrency { get; set; }

    /// <summary>
    /// Gets the total count of supported CVEs in catalog.
    /// </summary>
    public int TotalCatalogCVECount { get; set; }

    /// <summary>
    /// Gets the total count of CVEs in WSUS.
    /// </summary>
    public int TotalCVECount { get; set; }

    /// <summary>
    /// Gets the count of WSUS CVEs with supported applicability.
    /// </summary>
    public int TotalWsusCVECount { get; set; }

    /// <summary>
    /// Gets or sets the selected ConfigMgr WSUS authentication method.
    /// </summary>
    public ScanSccmAuthMethod ScanSccmConnectionMethod { get; set; }

    /// <summary>
    /// Indicates whether the saved ConfigMgr scan settings are complete enough
    /// to connect. SQL login details are required only for SQL authentication.
    /// </summary>
    public bool HasCompleteScanSccmConnectionSettings()
    {
        if (string.IsNullOrWhiteSpace(ScanSccmServerName) || string.IsNullOrWhiteSpace(ScanSccmDatabaseName))
        {
            return false;
        }
        // CurrentUser authentication needs no credentials. Any method other than CurrentUser or SqlUser
        // counts as incomplete.
        if (ScanSccmConnectionMethod == ScanSccmAuthMethod.CurrentUser)
        {
            return true;
        }
        return ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser
            && !string.IsNullOrWhiteSpace(ScanSccmUsername)
            && !string.IsNullOrWhiteSpace(ScanSccmPassword);
    }

    #endregion Logging

    #region CoreSettings

    /// <summary>
    /// Gets or Sets whether updates should be automatically enrolled based on SCCM.
    /// </summary>
    public bool AutoEnrollUpdatesBasedOnSCCM { get; set; }

    /// <summary>
    /// Gets or Sets whether applications should be automatically enrolled based on SCCM.
    /// </summary>
    public bool AutoEnrollApplicationsBasedOnSCCM { get; set; }

    /// <summary>
    /// Gets or Sets whether items under the threshold should be enrolled as metadata only.
    /// </summary>
    public bool AutoEnrollUnderThresholdAsMetadataOnly { get; set; }

    /// <summary>
    /// The options given to products that the SCCM database scan enrols, as the scan dialogs read them.
    /// </summary>
    public bool AutoEnrollDeleteShortcutsForUpdates { get; set; }
    public bool AutoEnrollDisableUpdaterForUpdates { get; set; }
    public bool AutoEnrollCreateLogForUpdates { get; set; }
    public bool AutoEnrollKillProcessForUpdates { get; set; }
    public bool AutoEnrollSkipInstallForUpdates { get; set; }
    public bool AutoEnrollDeleteShortcutsForApplications { get; set; }
    public bool AutoEnrollDisableUpdaterForApplications { get; set; }
    public bool AutoEnrollCreateLogForApplications { get; set; }
    public bool AutoEnrollAddProcessForApplications { get; set; }
    public bool AutoEnrollKillProcessForApplications { get; set; }
    public bool AutoEnrollSkipInstallForApplications { get; set; }

    /// <summary>
    /// The single-tenant Intune scan dialog's options (CyteToViewModel): the app registration it signs in with, whether and
    /// from how many devices it enrols what Intune detects, and the Win32 options given to what it enrols.
    /// </summary>
    public string IntuneApplicationId { get; set; } = string.Empty;
    public string IntuneApplicationSecret { get; set; } = string.Empty;
    public string IntuneAuthenticationUrl { get; set; } = TenantAuth.DEFAULT_AUTH_URL;
    public string IntuneAuthority { get; set; } = TenantAuth.DEFAULT_AUTHORITY;
    public string IntuneBaseUrl { get; set; } = TenantAuth.DEFAULT_GRAPH_BASE_URL;
    public bool AutoEnrollApplicationsBasedOnIntune { get; set; }
    public bool AutoEnrollUpdatesBasedOnIntune { get; set; }
    public int AutoEnrollWin32Threshold { get; set; } = 1;
    public int AutoEnrollUpdatesWin32Threshold { get; set; } = 1;
    public bool AutoEnrollCreateLogWin32ForApplications { get; set; }
    public bool AutoEnrollDeleteShortcutsWin32ForApplications { get; set; }
    public bool AutoEnrollDisableUpdaterWin32ForApplications { get; set; }
    public bool AutoEnrollKillProcessWin32ForApplications { get; set; }
    public bool AutoEnrollSkipInstallWin32ForApplications { get; set; }
    public bool AutoEnrollCreateLogWin32ForUpdates { get; set; }
    public bool AutoEnrollDeleteShortcutsWin32ForUpdates { get; set; }
    public bool AutoEnrollDisableUpdaterWin32ForUpdates { get; set; }
    public bool AutoEnrollKillProcessWin32ForUpdates { get; set; }
    public bool AutoEnrollSkipInstallWin32ForUpdates { get; set; }

    /// <summary>
    /// Gets or Sets a delay for application upgrades.
    /// </summary>
    public int DelayAppUpgrade { get; set; }

    /// <summary>
    /// Gets or Sets whether admin categories should be removed from retained applications.
    /// </summary>
    public bool RemoveAdminCategoriesFromRetainedApps { get; set; }

    /// <summary>
    /// Gets or Sets whether the app version should be removed.
    /// </summary>
    public bool RemoveAppVersion { get; set; }

    /// <summary>
    /// Gets or Sets whether SCCM applications are enabled.
    /// </summary>
    public bool EnableSccmApplications { get; set; }

    /// <summary>
    /// Gets or Sets whether SMS impersonation is enabled.
    /// </summary>
    public bool SmsImpersonation { get; set; }

    /// <summary>
    /// Gets or Sets the package update option.
    /// </summary>
    public PackageUpdateOptions PackageUpdateOption { get; set; }

    /// <summary>
    /// Gets or sets the SMS/Proivder site id for the sccm orchestration process
    /// </summary>
    public string SmsSiteId
    {
        get => _smsSiteId;
        set
        {
            // Null and "" count as equal, so changing between them neither stores the value nor
            // encrypts it again. The encrypted copy is refreshed only when the value really
            // changes.
            if ((_smsSiteId ?? "") != (value ?? ""))
            {
                _smsSiteId = value;
                // Encrypt before storing
                SmsSiteIdEncrypted = EncryptPassword(_smsSiteId);
            }
        }
    }

    /// <summary>
    /// Gets or sets the encrypted SMS/Provider site id.
    /// </summary>
    public string? SmsSiteIdEncrypted { get; set; }

    /// <summary>
    /// Gets or sets the billing collection id for the sccm orchestration process
    /// </summary>
    public string? SmsBillingCollectionId { get; set; }

    /// <summary>
    /// Gets or Sets whether applications should be moved.
    /// </summary>
    public bool MoveApplications { get; set; }

    /// <summary>
    /// Gets or Sets whether app retention is enabled.
    /// </summary>
    public bool EnableAppRetention { get; set; }

    /// <summary>
    /// Gets or Sets the range for app retention.
    /// </summary>
    public int AppRetentionRange { get; set; }

    /// <summary>
    /// Gets or sets if the deployment should be deleted
    /// </summary>
    public bool AppRetentionDeleteDeployments { get; set; }

    /// <summary>
    /// Gets or sets whether Intune encryption info should be retained.
    /// </summary>
    public bool RetainIntuneEncryptionInfo { get; set; }

    /// <summary>
    /// Gets or sets the number of items per page.
    /// Returns bound value between <see cref="GraphItemsPerPageMax"/> and <see cref="GraphItemsPerPageMin"/>
    /// </summary>
    public int GraphItemsPerPage
    {
        get
        {
            // The range is enforced when the value is read. The setter keeps the raw value, so the
            // field can hold a number outside the range while the property never returns one.
            if (_graphItemsPerPage < GraphItemsPerPageMin)
            {
                return GraphItemsPerPageMin;
            }
            else if (_graphItemsPerPage > GraphItemsPerPageMax)
            {
                return GraphItemsPerPageMax;
            }
            else
            {
                return _graphItemsPerPage;
            }
        }
        set
        {
            _graphItemsPerPage = value;
        }
    }

    #endregion CoreSettings

    #region Proxy

    /// <summary>
    /// Gets or Sets the type of the proxy.
    /// </summary>
    public ProxyMethods ProxyMethod
    {
        get { return _proxyMethod; }
        set
        {
            // An undefined enum value is ignored without an error, and the previous method is
            // kept.
            if (Enum.IsDefined(typeof(ProxyMethods), value))
            {
                _proxyMethod = value;
            }
        }
    }

    /// <summary>
    /// Gets or Sets the URL of the proxy.
    /// </summary>
    public string? ProxyUrl
    {
        get { return _proxyUrl; }
        set
        {
            _proxyUrl = value;
        }
    }

    /// <summary>
    /// Gets or Sets the port of the proxy.
    /// </summary>
    public int ProxyPort
    {
        get { return _proxyPort; }
        // The port is clamped to the range 0 to 65535. For example, -5 is stored as 0 and 70000 as
        // 65535.
        set { _proxyPort = Math.Min(Math.Max(0, value), 65535); }
    }

    /// <summary>
    /// Gets or Sets the login for the proxy.
    /// </summary>
    public string? ProxyLogin
    {
        get { return _proxyLogin; }
        set
        {
            _proxyLogin = value;
        }
    }

    /// <summary>
    /// Gets or Sets the password for the proxy.
    /// </summary>
    public string? ProxyPassword
    {
        get { return _proxyPassword; }
        set
        {
            _proxyPassword = value;
        }
    }

    #endregion Proxy

    /// <summary>
    /// Use a central app registration for all tenants, used for common communication.
    /// </summary>
    public bool _useExistingAppRegistration { get; set; }

    /// <inheritdoc cref="_useExistingAppRegistration"/>
    public bool UseExistingAppRegistration
    {
        get { return _useExistingAppRegistration; }
        set
        {
            _useExistingAppRegistration = value;
        }
    }

    /// <inheritdoc cref="_selectedExistingAppRegistration"/>
    public string? SelectedExistingAppRegistration
    {
        get { return _selectedExistingAppRegistration; }
        set
        {
            _selectedExistingAppRegistration = value;
        }
    }

    /// <summary>
    /// Gets or Sets the thumbprint of the certificate used for OAuth.
    /// </summary>
    public string? OAuthCertificateThumbprint
    {
        get { return _oAuthCertificateThumbprint; }
        set
        {
            _oAuthCertificateThumbprint = value;
        }
    }

    /// <summary>
    /// Gets or Sets the certificate store name used for OAuth.
    /// </summary>
    public string? OAuthCertificateStoreName
    {
        get { return _oAuthCertificateStoreName; }

        set
        {
            _oAuthCertificateStoreName = value;
        }
    }

    /// <summary>
    /// Central app registration uses certificate auth instead of client secret.
    /// </summary>
    public bool _useOAuthCertificateAuth { get; set; }

    /// <inheritdoc cref="_useOAuthCertificateAuth"/>
    public bool UseOAuthCertificateAuth
    {
        get { return _useOAuthCertificateAuth; }
        set
        {
            _useOAuthCertificateAuth = value;
        }
    }

    /// <summary>
    /// Gets or Sets the client ID for OAuth.
    /// </summary>
    public string? OAuthClientId
    {
        get { return _oAuthClientId; }
        set
        {
            _oAuthClientId = value;
        }
    }

    /// <summary>
    /// Gets or Sets the client secret for OAuth.
    /// </summary>
    public string? OAuthClientSecret
    {
        get { return _oAuthClientSecret; }
        set
        {
            _oAuthClientSecret = value;
        }
    }

    /// <summary>
    /// Gets or Sets the tenant ID for OAuth.
    /// </summary>
    public string? OAuthTenantId
    {
        get { return _oAuthTenantId; }
        set
        {
            _oAuthTenantId = value;
        }
    }

    /// <summary>
    /// Gets or Sets whether to send an email report.
    /// </summary>
    public bool SendEmailReport
    {
        get { return _sendEmailReport; }
        set { _sendEmailReport = value; }
    }

    /// <summary>
    /// Gets or Sets the sender's email for SMTP.
    /// </summary>
    public string? SmtpSender
    {
        get { return _smtpSender; }
        set
        {
            _smtpSender = value;
        }
    }

    /// <summary>
    /// Gets or Sets the recipients' email addresses for SMTP.
    /// </summary>
    public string? SmtpRecipients
    {
        get { return _smtpRecipients; }
        set
        {
            _smtpRecipients = value;
        }
    }

    /// <summary>
    /// Gets or Sets the CC email addresses for SMTP.
    /// </summary>
    public string? SmtpCCRecipients
    {
        get { return _smtpCCRecipients; }
        set
        {
            _smtpCCRecipients = value;
        }
    }

    /// <summary>
    /// Gets or Sets the SMTP server.
    /// </summary>
    public string? SmtpServer
    {
        get { return _smtpServer; }
        set
        {
            _smtpServer = value;
        }
    }

    /// <summary>
    /// Gets or Sets the SMTP port.
    /// </summary>
    public int SmtpPort
    {
        get { return _smtpPort; }
        set
        {
            _smtpPort = value;
        }
    }

    /// <summary>
    /// Gets or Sets whether to use TLS for SMTP.
    /// </summary>
    public bool SmtpUseTLS
    {
        get { return _smtpUseTLS; }
        set { _smtpUseTLS = value; }
    }

    /// <summary>
    /// Gets or Sets the authentication method for SMTP.
    /// </summary>
    public SmtpAuthenticationMethod SmtpAuthMethod { get; set; }

    /// <summary>
    /// Gets or Sets the login for SMTP.
    /// </summary>
    public string? SmtpLogin
    {
        get { return _smtpLogin; }
        set
        {
            _smtpLogin = value;
        }
    }

    /// <summary>
    /// Gets or Sets the password for SMTP.
    /// </summary>
    public string? SmtpPassword
    {
        get { return _smtpPassword; }
        set
        {
            _smtpPassword = value;
        }
    }

    /// <summary>
    /// Gets or sets whether no email should be sent on manual sync
    /// </summary>
    public bool NoEmailForManualSync { get; set; }

    /// <summary>
    /// Gets or Sets whether to use the modern email report.
    /// </summary>
    public bool UseModernEmailReport
    {
        get { return _useModernEmailReport; }
        set { _useModernEmailReport = value; }
    }

    /// <summary>
    /// Gets or Sets whether webhook notifications are enabled.
    /// </summary>
    public bool WebhookNotifications { get; set; }

    /// <summary>
    /// Gets or Sets whether to delete the local content file.
    /// </summary>
    public bool DeleteLocalContentFile { get; set; }

    /// <summary>
    /// Gets or Sets whether self-update is disabled.
    /// </summary>
    public bool DisableSelfUpdate { get; set; }

    /// <summary>
    /// Gets or Sets whether the SCCM feature is disabled.
    /// </summary>
    public bool DisableSccmFeature { get; set; }

    /// <summary>
    /// Gets or Sets whether the WSUS feature is disabled.
    /// </summary>
    public bool DisableWsusFeature { get; set; }

    /// <summary>
    /// Gets or Sets whether the Intune feature is disabled.
    /// </summary>
    public bool DisableIntuneFeature { get; set; }

    /// <summary>
    /// Gets or Sets whether updates should be shown.
    /// </summary>
    public bool ShowUpdates { get; set; }

    /// <summary>
    /// Gets or Sets whether the local content repository is used as the primary source
    /// </summary>
    public bool UseLocalContentRepositoryAsPrimarySource { get; set; }

    /// <summary>
    /// Gets or Sets whether the system account should be used.
    /// </summary>
    public bool UseSystemAccount { get; set; }

    /// <summary>
    /// Gets or sets if a preview release update should be used
    /// </summary>
    public bool AllowPreviewBuilds { get; set; }

    /// <summary>
    /// Gets the .NET Framework version.
    /// </summary>
    public int DotNetFrameworkVersion
    {
        get
        {
            try
            {
               // Open the registry key
               var net = new Registry("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Full");
               // Release is the framework's release number, not a version string. A missing value
               // reads as "0", and a value that fails to parse is caught and also gives 0.
               return int.Parse(net.GetRegistryValueOrDefault("Release", "0", RegistryBaseKey.LocalMachine));
            }
            catch
            {
                return 0;
            }
        }
    }

    /// <summary>
    /// Gets or sets the configuration API port, stored in the registry.
    /// </summary>
    public static int ConfigApiPort
    {
        get
        {
            var configuredValue = _velverenRegistryProvider.GetRegistryValue("ConfigApiPort");
            // A value that is missing, not a number, zero or negative gives DefaultConfigApiPort.
            // The setter writes any value, so a saved 0 reads back as the default.
            return int.TryParse(configuredValue, out var port) && port > 0
                ? port
                : DefaultConfigApiPort;
        }
        set
        {
            _velverenRegistryProvider.SetRegistryValue("ConfigApiPort", value.ToString());
        }
    }

    /// <summary>
    /// Returns true when an explicit configuration API port has been saved in the
    /// registry.
    /// </summary>
    public static bool IsConfigApiPortConfigured
    {
        get
        {
            var configuredValue = _velverenRegistryProvider.GetRegistryValue("ConfigApiPort");
            // This uses the same rule as the getter, so a stored 0 or an unparsable value counts
            // as not configured.
            return int.TryParse(configuredValue, out var port) && port > 0;
        }
    }

    /// <summary>
    /// Clears all customer-specific cloud state.
    /// </summary>
    public void ClearCloudConfiguration()
    {
        CustomerId = string.Empty;
        PublicKey1 = string.Empty;
        PublicKey2 = string.Empty;
        ConnectionName = string.Empty;
        MigrationEnabled = false;
        // Every API URL is reset to the default host. BackfillMissingCloudApiBaseUrls treats that
        // host as missing.
        CloudBaseUrl = "https://portal.vendor.example";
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

        if (IntuneTenants.Any(t => t.EnabledCustomApplications.Any()
            || t.EnabledCustomUpdates.Any()
            || t.EnabledWinGetApplications.Any()
            || t.EnabledWinGetUpdates.Any()))
        {
            foreach (var tenant in IntuneTenants.Where(t => t.EnabledCustomApplications.Any()
                || t.EnabledCustomUpdates.Any()
                || t.EnabledWinGetApplications.Any()
                || t.EnabledWinGetUpdates.Any()))
            {
                // Tenant enablement lists are cleared along with the application lists above, so
                // no tenant keeps entries after those lists are emptied.
                tenant.EnabledCustomApplications.Clear();
                tenant.EnabledCustomUpdates.Clear();
                tenant.EnabledWinGetApplications.Clear();
                tenant.EnabledWinGetUpdates.Clear();
            }
        }
    }

    /// <summary>
    /// Sets cloud API base URLs that are missing or still at the default host
    /// to the single known regional URL. Returns the names of the settings
    /// that were changed.
    /// </summary>
    public IReadOnlyList<string> BackfillMissingCloudApiBaseUrls()
    {
        var backfilled = new List<string>();
        // Without a configured cloud connection nothing is changed, and an empty list is returned.
        if (!IsCloudConfigured())
        {
            return backfilled;
        }

        // GeoApiBaseUrl is not part of this set, so this method never backfills it.
        var cloudApiUrls = new Dictionary<string, string?>(StringComparer.InvariantCultureIgnoreCase)
        {
            [nameof(UsersApiBaseUrl)] = UsersApiBaseUrl,
            [nameof(CatalogApiBaseUrl)] = CatalogApiBaseUrl,
            [nameof(SettingsApiBaseUrl)] = SettingsApiBaseUrl,
            [nameof(StorageApiBaseUrl)] = StorageApiBaseUrl,
            [nameof(StorageUploadApiBaseUrl)] = StorageUploadApiBaseUrl,
            [nameof(MigrationApiBaseUrl)] = MigrationApiBaseUrl
        };

        var knownApiBaseUrls = cloudApiUrls.Values
            .Where(url => !string.IsNullOrWhiteSpace(url)
                && !url.Equals("https://portal.vendor.example", StringComparison.InvariantCultureIgnoreCase))
            .Select(url => url!.TrimEnd('/'))
            .Distinct(StringComparer.InvariantCultureIgnoreCase)
            .ToList();
        if (knownApiBaseUrls.Count == 0)
        {
            return backfilled;
        }
        // Two or more distinct non-default URLs leave every setting unchanged, because copying one
        // of them could point a service at the wrong region.
        if (knownApiBaseUrls.Count > 1)
        {
            _log?.LogDebug(
                $"Cloud API base URLs resolve to more than one host ({string.Join(", ", knownApiBaseUrls)}); " +
                "leaving them unchanged because the region cannot be inferred safely.");
            return backfilled;
        }

        var cloudApiBaseUrl = knownApiBaseUrls[0];
        foreach (var cloudApiUrl in cloudApiUrls)
        {
            var settingName = cloudApiUrl.Key;
            var value = cloudApiUrl.Value;
            // Only empty or default-host values are replaced. A value that is already set is never
            // overwritten, even when it differs only by a trailing slash.
            if (string.IsNullOrWhiteSpace(value)
                || value.Equals("https://portal.vendor.example", StringComparison.InvariantCultureIgnoreCase))
            {
                switch (settingName)
                {
                    case nameof(UsersApiBaseUrl):
                        UsersApiBaseUrl = cloudApiBaseUrl;
                        break;
                    case nameof(CatalogApiBaseUrl):
                        CatalogApiBaseUrl = cloudApiBaseUrl;
                        break;
                    case nameof(SettingsApiBaseUrl):
                        SettingsApiBaseUrl = cloudApiBaseUrl;
                        break;
                    case nameof(StorageApiBaseUrl):
                        StorageApiBaseUrl = cloudApiBaseUrl;
                        break;
                    case nameof(StorageUploadApiBaseUrl):
                        StorageUploadApiBaseUrl = cloudApiBaseUrl;
                        break;
                    case nameof(MigrationApiBaseUrl):
                        MigrationApiBaseUrl = cloudApiBaseUrl;
                        break;
                }

                backfilled.Add(settingName);
            }
        }

        if (backfilled.Count > 0)
        {
            _log?.LogDebug(
                $"Cloud API base URLs missing from settings.xml were set to the region URL {cloudApiBaseUrl}: " +
                $"{string.Join(", ", backfilled)}.");
        }

        return backfilled;
    }

    /// <summary>
    /// Represents whether a web migration has to be done.
    /// </summary>
    public bool MigrationEnabled { get; set; }

    /// <summary>
    /// Provider used to store keys
    /// </summary>
    public static string KeyProvider
    {
        get
        {
            // When the registry has no value, the platform crypto provider name is returned.
            return _velverenRegistryProvider.GetRegistryValueOrDefault("KeyProvider", "Microsoft Platform Crypto Provider").ToString();
        }
        set
        {
            _velverenRegistryProvider.SetRegistryValue("KeyProvider", value);
        }
    }

    /// <summary>
    /// Gets or Sets whether the cloud connection was auto cleared after last run.
    /// </summary>
    public bool CloudConnectionAutoCleared { get; set; }

    /// <summary>
    /// Reloads all settings from the settings file
    /// </summary>
    public void Reload()
    {
        // When the file is missing, the current in-memory values are kept as they are and only a
        // warning is logged.
        if (File.Exists(SettingsPath))
        {
            LoadSettings();
        }
        else
        {
            _log?.LogWarning("Settings file doesn't exist. The default settings will be used.");
        }
    }
    private bool SettingShouldProcess(ref XElement settingElement, string elementName, XElement rootElement)
    {
        // The ref argument is always overwritten, and with null when the element is absent.
        // Callers should skip the setting when false is returned and must not use the old element.
        settingElement = rootElement.Element(elementName); // element is nullable
        return settingElement is not null;
    }

}
