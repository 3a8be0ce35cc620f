/*
 * Maintains one WQL connection to a ConfigMgr SMS Provider and uses it to manage security scopes
 * (SMS_SecuredCategory) and the objects assigned to them. The constructor connects only when the
 * connection policy and IsConfigured both allow it, and repeats that setup after every
 * CoreSettingsSavedEvent. EnsureConnection reads provider, login and password from the settings
 * service and compares them with the values recorded at the last successful connect. It rebuilds
 * the WqlConnectionManager when they differ or the current one fails its check, then records site
 * code, versions and the install-behavior flag. UpdateSecurityScopes and
 * GetSecurityScopeMemberships throw while the cached SecurityScopes list is empty, so
 * RefreshSecurityScopes has to run before them.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using AlroRex.ConfigMgr;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.Utilities;
using PelbeFen;
using TordeNia.ConfigMgr;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using static PelbeFen.Enums;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        private const string ADMIN_COMMENT = "Created by RallaTix Version";
        private readonly AlroRex.Services.Interfaces.ICoreSettingsService _coreSettingsService;
        private readonly IEventAggregator _eventAggregator;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Null means no usable connection. EnsureConnection sets it; InvalidateConnection and
        /// every failed connect put it back to null, so the next call builds a fresh manager.
        /// </summary>
        private WqlConnectionManager _connectionManager;
        private Version consoleVersion;
        /// <summary>
        /// Support ID, site code, site version and console version below are refreshed after each
        /// new connection and keep their values from the last successful connect.
        /// </summary>
        private string supportId;
        private string siteCode;
        private Version siteVersion;

        /// <summary>
        /// True only when both the connected site version and the admin console version reach the
        /// minimums declared further down.
        /// </summary>
        private bool supportsInstallBehavior;

        // Track the current connection settings to detect changes
        private string _connectedSmsProviderName;
        private string _connectedUserName;
        /// <summary>
        /// Only a SHA-256 hash of the password used for the live connection is kept, so a change
        /// can be detected without holding the plain text.
        /// </summary>
        private string _connectedPasswordHash;

        /// <summary>
        /// Version string of the assembly running this code, read once when the instance is
        /// created.
        /// </summary>
        private readonly string publishedByVersion =
            Assembly.GetExecutingAssembly().GetName().Version.ToString();

        // Install Behavior setting api requirements based on testing
        private readonly Version _min_console_version_for_install_behavior = new Version("5.00.8498.1500");
        /// <summary>
        /// Example: site 5.00.8498.1000 with console 5.00.8498.1400 gives no install-behavior
        /// support, because the console is below the console minimum.
        /// </summary>
        private readonly Version _min_site_version_for_install_behavior = new Version("5.00.8498.1000");
        /// <summary>
        /// Cache of all scopes, filled by RefreshSecurityScopes. The property has no setter, but
        /// the list itself is cleared and refilled in place.
        /// </summary>
        public List<SmsSecuredCategory> SecurityScopes { get; } = new List<SmsSecuredCategory>();

        public SmsProviderConfigMgrRepository(
            AlroRex.Services.Interfaces.ICoreSettingsService coreSettingsService,
            IEventAggregator eventAggregator,
            AlroRex.Factories.ILoggerFactory loggerFactory)
        {
            _coreSettingsService = coreSettingsService;
            // The logger and the settings service must be assigned before SetupSmsProvider runs,
            // because it uses both.
            _logger = loggerFactory.CreateInstance(GetType().Name);
            _eventAggregator = eventAggregator;
            // A failed connection is logged inside SetupSmsProvider and does not stop
            // construction.
            SetupSmsProvider();

            // Reconnect automatically whenever any settings are saved
            _eventAggregator.Subscribe<CoreSettingsSavedEvent>(e => { SetupSmsProvider(); });
        }

        /// <summary>
        /// Returns without touching any existing connection when no feature needs one, and does
        /// nothing when settings are incomplete. Connection errors are logged rather than thrown,
        /// so the settings-saved handler can never fail on them.
        /// </summary>
        private void SetupSmsProvider()
        {
            // Connecting is deferred until an enabled feature actually needs it - see
            // ShouldConnect below for the gate.
            if (!ShouldConnect(out string reason))
            {
                _logger.LogDebug("No enabled feature requires ConfigMgr - skipping the SMS Provider connection.");
                return;
            }

            if (IsConfigured())
            {
                _logger.LogDebug($"Connecting to the SMS Provider because {reason}.");
                try
                {
                    EnsureConnection();
                }
                catch (Exception e)
                {
                    _logger.LogException("while establishing initial connection to the SMS Provider", e);
                }
            }
        }

        /// <summary>
        /// Gate for establishing the SMS Provider connection, delegating to
        /// <see cref="ConfigMgrConnectionPolicy"/>.
        /// Virtual so tests can exercise repository wiring without going through the policy.
        /// </summary>
        protected virtual bool ShouldConnect(out string reason)
            => ConfigMgrConnectionPolicy.IsConnectionNeeded(_coreSettingsService.GetCoreSettings(), out reason);

        /// <summary>
        /// Live settings snapshot, read fresh from the settings service on every access.
        /// </summary>
        protected AlroRex.Settings.CoreSettings CurrentCoreSettings => _coreSettingsService.GetCoreSettings();

        /// <summary>
        /// Each of these reads the current settings on every access, so a saved change is picked up
        /// by the next EnsureConnection call without copying anything.
        /// </summary>
        private string password => _coreSettingsService.GetCoreSettings().SmsPassword;
        private string smsProviderName => _coreSettingsService.GetCoreSettings().SmsProviderName;
        private string userName => _coreSettingsService.GetCoreSettings().SmsLogin;

        /// <summary>
        /// Does nothing when there is no manager. Otherwise it disposes the manager and clears the
        /// manager and the three tracked connection values, so ConnectionSettingsChanged and
        /// EnsureConnection start from a clean state.
        /// </summary>
        public void InvalidateConnection()
        {
            if (_connectionManager != null)
            {
                _logger.LogInformation($"Clearing existing SMS Provider connection to '{_connectedSmsProviderName}' (User: {_connectedUserName ?? "SYSTEM"})");
                try
                {
                    _connectionManager.Dispose();
                    _logger.LogDebug("Previous SMS Provider connection manager disposed successfully");
                }
                catch (Exception disposeEx)
                {
                    // A failing Dispose is only logged as a warning; the fields below are still
                    // cleared.
                    _logger.LogWarning($"Error disposing previous SMS Provider connection manager: {disposeEx.Message}");
                }
                _connectionManager = null;
                _connectedSmsProviderName = null;
                _connectedUserName = null;
                _connectedPasswordHash = null;
                _logger.LogInformation("SMS Provider connection cleared - new connection will be established on next operation");
            }
        }

        /// <summary>
        /// Reports true when the provider, the user name or the password hash differs from what the
        /// live connection used. Provider names are compared after loopback resolution and ignoring
        /// case, and user names ignore case with null treated as empty. For example, "ADMIN"
        /// against "admin" is not a change.
        /// </summary>
        private bool ConnectionSettingsChanged(string smsProvider, string username, string password)
        {
            // Compare original values to connected values
            // Resolve "localhost" to machine name for accurate comparison
            string resolvedSmsProvider = NetUtil.ResolveLocalhostToMachineName(smsProvider);
            // An empty tracked name becomes null, so any non-empty requested provider counts as
            // changed.
            string resolvedConnectedSmsProvider = string.IsNullOrEmpty(_connectedSmsProviderName)
                ? null
                : NetUtil.ResolveLocalhostToMachineName(_connectedSmsProviderName);

            var smsProviderChanged = !string.Equals(resolvedSmsProvider, resolvedConnectedSmsProvider, StringComparison.OrdinalIgnoreCase);
            var usernameChanged = !string.Equals(username ?? string.Empty, _connectedUserName ?? string.Empty, StringComparison.OrdinalIgnoreCase);
            
            // Hash the password and compare hashes for change detection
            string currentPasswordHash = GetPasswordHash(password);
            // Hashes are compared ordinally. Because GetPasswordHash turns both null and "" into
            // an empty string, switching between them is not a change.
            var passwordChanged = !string.Equals(currentPasswordHash, _connectedPasswordHash, StringComparison.Ordinal);

            if (smsProviderChanged || usernameChanged || passwordChanged)
            {
                // The password message is written only for named logins, because the SYSTEM
                // account has no password.
                if (passwordChanged && !string.IsNullOrEmpty(username))
                {
                    _logger.LogInformation($"SMS Provider password changed");
                }
                return true;
            }

            return false;
        }

        /// <summary>
        /// Creates a hash of the password for comparison purposes (to detect password changes without storing plain text in logs).
        /// </summary>
        internal static string GetPasswordHash(string? password)
        {
            // Null or empty input returns an empty string instead of a hash. Any other password
            // always gives a 44-character Base64 string, since the digest is 32 bytes.
            if (string.IsNullOrEmpty(password))
                return string.Empty;

            using (var sha256 = System.Security.Cryptography.SHA256.Create())
            {
                var passwordBytes = System.Text.Encoding.UTF8.GetBytes(password);
                var hashBytes = sha256.ComputeHash(passwordBytes);
                return Convert.ToBase64String(hashBytes);
            }
        }

        public bool IsConfigured()
        {
            return IsConfigured(smsProviderName, userName, password);
        }

        /// <summary>
        /// Needs a non-blank provider. A blank user name means the SYSTEM account and needs no
        /// password, while a named user also needs a non-blank password. Example: ("cm01", "",
        /// null) is configured; ("cm01", "svc", "") is not.
        /// </summary>
        private bool IsConfigured(string smsProvider, string username, string password)
        {
            // The SMS provider FQDN is required; a username isn't. A blank username means the
            // connection is made as the SYSTEM account.
            return !string.IsNullOrWhiteSpace(smsProvider) &&
                   (string.IsNullOrWhiteSpace(username) || (!string.IsNullOrWhiteSpace(username) && !string.IsNullOrWhiteSpace(password)));
        }

        /// <summary>
        /// Checking the connection may open or rebuild it as a side effect. Any exception from
        /// EnsureConnection is swallowed and reported as false.
        /// </summary>
        public bool IsConnected()
        {
            if (!IsConfigured())
                return false;

            try
            {
                EnsureConnection();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Reads provider, login and password from the settings at the time of the call.
        /// </summary>
        public void EnsureConnection()
        {
            // Delegate to the overload with explicit parameters so the connection
            // is always driven by a single, consistent implementation
            EnsureConnection(smsProviderName, userName, password);
        }
        /// <summary>
        /// Order of steps: validate the arguments, normalise the provider name, drop the connection
        /// if the settings changed, then reconnect only when no working manager remains. On success
        /// the connection values are recorded and the site details are read from the manager.
        /// </summary>
        public void EnsureConnection(string smsProvider, string username, string password)
        {
            try
            {
                // Incomplete settings throw ConfigMgrNotConfiguredException before any connection
                // state is changed.
                if (!IsConfigured(smsProvider, username, password))
                    throw new ConfigMgrNotConfiguredException();

                // Resolve "localhost" and other loopback addresses to machine name for Kerberos authentication
                smsProvider = NetUtil.ResolveLocalhostToMachineName(smsProvider);

                // Check if connection settings have changed
                if (_connectionManager != null && ConnectionSettingsChanged(smsProvider, username, password))
                {
                    _logger.LogInformation("SMS Provider connection settings have changed. Invalidating existing connection.");
                    // The provider name compared here is already resolved, and the tracked name
                    // was stored the same way, so "localhost" and the machine name count as the
                    // same provider.
                    InvalidateConnection();
                }

                // confirm existing connectionManager isn't valid
                if (_connectionManager == null || !CanGetSite())
                {
                    // The same test is repeated inside this try, so an exception from the check
                    // itself also reaches the cleanup catch below.
                    try
                    {
                        // confirm existing connectionManager isn't valid again
                        if (_connectionManager == null || !CanGetSite())
                        {
                            // The new manager is assigned before connecting, so every failure
                            // branch must set it back to null to keep "null means not connected"
                            // true.
                            _connectionManager = new WqlConnectionManager();
                            using (_logger.StartPerfTimer($"Getting the list of SMS_ProviderLocation from [{smsProvider}]"))
                            {
                                if (!string.IsNullOrEmpty(username))
                                {
                                    string pwdTrace = !string.IsNullOrEmpty(password) ? " and provided password" : " and no password";
                                    _logger.LogDebug($"Username={username}{pwdTrace}");
                                    // Connect reports failure through its return value rather than
                                    // an exception, so false is turned into
                                    // UnauthorizedAccessException here.
                                    bool connected = _connectionManager.Connect(smsProvider, username, password);
                                    if (!connected)
                                    {
                                        _connectionManager = null;
                                        _logger.LogError("Failed to connect to the SMS Provider with the provided credentials");
                                        throw new UnauthorizedAccessException("Failed to connect to the SMS Provider with the provided credentials");
                                    }
                                }
                                else
                                {
                                    _logger.LogDebug("Using SYSTEM account");
                                    try
                                    {
                                        // The single-argument Connect connects as the account this
                                        // process runs under, which the log calls SYSTEM.
                                        bool connected = _connectionManager.Connect(smsProvider);
                                        if (!connected)
                                        {
                                            _connectionManager = null;
                                            _logger.LogError("Failed to connect to the SMS Provider as SYSTEM");
                                            throw new UnauthorizedAccessException("Failed to connect to the SMS Provider as SYSTEM");
                                        }
                                    }
                                    catch (Exception e)
                                    {
                                        // This catch also receives the UnauthorizedAccessException
                                        // thrown just above, so that failure is logged here and
                                        // again by the outer catches.
                                        _connectionManager = null;
                                        _logger.LogException($"while connecting to {smsProvider} using the SYSTEM account", e);
                                        throw;
                                    }
                                }
                            }

                            // Track the connection settings that were used
                            _connectedSmsProviderName = smsProvider;
                            // These values are recorded only after a successful connect;
                            // ConnectionSettingsChanged compares against them on later calls.
                            _connectedUserName = username;
                            _connectedPasswordHash = GetPasswordHash(password);

                            _logger.LogDebug("SMS Provider Connection Manager Properties");
                            // Each manager property is logged. Collections are flattened into a
                            // comma-separated list and null items show as "null"; strings are left
                            // whole, although they are also IEnumerable. Example: an array {"A",
                            // null} logs "A, null".
                            foreach (var kvp in _connectionManager.NamedValueDictionary)
                            {
                                // Check if the value is a collection (array, list, etc.)
                                if (kvp.Value is System.Collections.IEnumerable enumerable && !(kvp.Value is string))
                                {
                                    var items = new List<string>();
                                    foreach (var item in enumerable)
                                    {
                                        items.Add(item?.ToString() ?? "null");
                                    }
                                    _logger.LogDebug($"Property: {kvp.Key} - Value: {string.Join(", ", items)}");
                                }
                                else
                                {
                                    _logger.LogDebug($"Property: {kvp.Key} - Value: {kvp.Value}");
                                }
                            }

                            // The machine name the manager reports can differ from the provider
                            // name that was requested.
                            _logger.LogInformation($"ConfigMgr WqlConnection requested from {smsProvider} and created to {_connectionManager.NamedValueDictionary["ProviderMachineName"]}");

                            // Settings are saved only when the stored SmsSiteId is blank or
                            // differs, ignoring case, from the support ID just read, which avoids
                            // a save on every reconnect.
                            supportId = GetConfigMgrSupportId();
                            var coreSettings = _coreSettingsService.GetCoreSettings();
                            if (string.IsNullOrWhiteSpace(coreSettings.SmsSiteId) ||
                                !coreSettings.SmsSiteId.Equals(supportId, System.StringComparison.InvariantCultureIgnoreCase))
                            {
                                coreSettings.SmsSiteId = supportId;
                                _coreSettingsService.SaveCoreSettings(coreSettings);
                            }
                            siteCode = _connectionManager.NamedValueDictionary["ConnectedSiteCode"].ToString();
                            // The Version constructor throws on a malformed string. That throw
                            // lands in the catch below, which discards the new connection.
                            siteVersion = new Version(_connectionManager.NamedValueDictionary["ConnectedSiteVersion"].ToString());
                            consoleVersion = AssemblyResolver.GetAdminConsoleVersion(_logger);

                            supportsInstallBehavior = siteVersion >= _min_site_version_for_install_behavior &&
                                                      consoleVersion >= _min_console_version_for_install_behavior;
                        }
                    }
                    catch (Exception e)
                    {
                        // Tracked values are cleared only when a manager is still set; branches
                        // that already nulled the manager have done their own cleanup. The
                        // exception is then rethrown.
                        _logger.LogException("while ensuring connection to ConfigMgr SMS Provider", e);
                        // Ensure _connectionManager remains null after failure
                        if (_connectionManager != null)
                        {
                            _connectionManager = null;
                            _connectedSmsProviderName = null;
                            _connectedUserName = null;
                            _connectedPasswordHash = null;
                        }
                        throw;
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure, including ConfigMgrNotConfiguredException, is logged here and
                // rethrown to the caller.
                _logger.LogException("while ensuring connection to ConfigMgr SMS Provider", ex);
                throw;
            }
        }
        

        /// <summary>
        /// The list is cleared first. If fetching the scopes throws, SecurityScopes stays empty and
        /// scope methods that check it will throw EmptyListException.
        /// </summary>
        public void RefreshSecurityScopes()
        {
            SecurityScopes.Clear();
            SecurityScopes.AddRange(GetSecurityScopes());
        }

        public void RemoveObjectScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            // Builds a WQL object path with the composite key: category ID and object key as
            // escaped string literals, and the object type as its enum integer.
            var scopeMembership = GetInstanceByIdentifier($"SMS_SecuredCategoryMembership.CategoryID='{EscapeWqlValue(scopeId)}',ObjectKey='{EscapeWqlValue(objectKey)}',ObjectTypeId={Convert.ToInt32(objectType)}");
            if (scopeMembership == null)
            {
                // No matching membership is reported as ArgumentOutOfRangeException, not as a
                // silent no-op.
                throw new ArgumentOutOfRangeException("Unable to find matching scope, object, and object type.");
            }
            scopeMembership.Delete();
        }

        /// <summary>
        /// Updates security scopes (AppRole) to have exactly the provided list - no more, no less.
        /// </summary>
        /// <param name="packageID">The package ID of the application</param>
        /// <param name="sccmAppRoleScopeTagIds">The list of security scope category IDs</param>
        /// <param name="enforceScopes">true indicates that the Application will be removed from any scopes not on the provided list</param>
        /// <exception cref="ArgumentNullException"></exception>
        /// <exception cref="EmptyListException"></exception>
        public void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes)
        {
            // Steps: look up the application's model name, add any wanted scope it lacks, and,
            // only when enforceScopes is true, remove scopes it has that were not requested.
            if (packageID == null)
            {
                _logger.LogError($"Cannot update security scopes for packageID=null");
                throw new ArgumentNullException(nameof(packageID));
            }
            
            // Scope IDs are matched against the cached list, so an empty cache would make every
            // requested scope look unknown.
            if (!SecurityScopes.Any())
            {
                _logger.LogError($"Cannot update Security Scopes for packageID={packageID} because the list of known SecurityScopes is empty." +
                    $"RefreshSecurityScopes should be called prior to UpdateSecurityScopes");
                throw new EmptyListException(nameof(SecurityScopes));
            }

            var appModelName = GetApplicationModelNameFromPackageId(packageID);

            var application = GetApplicationFromModelName(appModelName);
            // The wrapped Application object is used here only for its Title and Name in log
            // messages.
            var app = (Application)application.InnerAppManObject;

            // enumerate the keys (CategoryIDs) of the Scopes that should map to
            // this application
            var scopesFromSms = SecurityScopes
                .Where(s => sccmAppRoleScopeTagIds.Contains(s.CategoryId));

            // Retrieve the scopes that are missing and add them if not
            var missingScopes = GetMissingScopes(appModelName, Enums.ConfigMgrObjectType.Application, scopesFromSms);

            // A failure while adding a scope is not caught and stops the update; failures while
            // removing are only logged.
            foreach (var scope in missingScopes)
            {
                _logger.LogInformation($"Adding a missing security scope to {app.Title}: {scope.CategoryName}");
                AddObjectToSecurityScope(scope.CategoryId, appModelName, Enums.ConfigMgrObjectType.Application);
            }

            // Handle enforceScopes being true and remove scopes that are not on the provided list
            if (enforceScopes)
            {
                // Any requested ID that is not in the SecurityScopes cache was already dropped by
                // the Where above, so it is never added, and enforcement can remove existing
                // memberships of such a scope.
                _logger.LogDebug($"Product is configured to enforce selected scopes. Checked for unexpected scopes");
                // Get a collection of the scopes that should be removed because they're not mapped
                var scopesToRemove = GetExtraScopes(appModelName, Enums.ConfigMgrObjectType.Application, scopesFromSms);

                if (scopesToRemove.Any())
                {
                    _logger.LogInformation($"Identified {scopesToRemove.Count()} unneeded scopes and Enforce Scopes is true.");

                    foreach (var scopeToRemove in scopesToRemove)
                    {
                        _logger.LogInformation($"Removing {scopeToRemove.CategoryName} from {app.Name}");
                        try
                        {
                            // Each removal has its own try, so one failure is logged and the
                            // remaining scopes are still removed.
                            RemoveObjectScope(scopeToRemove.CategoryId, appModelName, Enums.ConfigMgrObjectType.Application);
                        }
                        catch (Exception ex)
                        {
                            _logger.LogException($"while trying to remove scope {scopeToRemove.CategoryName} from {app.Name}", ex);
                        }
                    }
                }
            }
        }

        public void AddObjectToSecurityScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            // The instance exists only on the provider after Put. ObjectTypeID is written as the
            // decimal string of the enum value.
            var scopeMembership = CreateInstance("SMS_SecuredCategoryMembership");
            scopeMembership["CategoryID"].StringValue = scopeId;
            scopeMembership["ObjectKey"].StringValue = objectKey;
            scopeMembership["ObjectTypeID"].StringValue = Convert.ToInt32(objectType).ToString();
            scopeMembership.Put();
        }

        public SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription)
        {
            // CategoryID is not set here. Get re-reads the instance after Put so the ID the
            // provider assigned can be returned.
            var scope = CreateInstance("SMS_SecuredCategory");
            scope["CategoryName"].StringValue = scopeName;
            scope["CategoryDescription"].StringValue = scopeDescription;
            scope.Put();
            scope.Get();

            return new SmsSecuredCategory()
            {
                CategoryId = scope.Properties["CategoryID"].StringValue,
                CategoryName = scopeName,
                CategoryDescription = scopeDescription
            };
        }

        public void DeleteSecurityScope(string scopeId)
        {
            // Three checks run in turn: a null ID, an ID with no matching scope, and a built-in
            // scope. The last two throw ArgumentOutOfRangeException; only a scope that passes all
            // three is deleted.
            if (scopeId == null)
            {
                _logger.LogError($"Cannot delete security scope with scopeId=null.");
                throw new ArgumentNullException(nameof(scopeId));
            }
            var scope = GetInstanceByIdentifier($"SMS_SecuredCategory.CategoryID='{EscapeWqlValue(scopeId)}'"); 
            if (scope == null)
            {
                throw new ArgumentOutOfRangeException(nameof(scopeId));
            }

            if (scope.Properties["IsBuiltIn"].BooleanValue)
            {
                throw new ArgumentOutOfRangeException(nameof(scopeId), "Deleting a built-in security scope is not allowed.");
            }
            scope.Delete();
        }

        /// <summary>
        /// Only the first row returned is mapped. With no match the method throws, unlike
        /// GetSecurityScopeByName, which returns null.
        /// </summary>
        public SmsSecuredCategory GetSecurityScope(string categoryId)
        {
            if (categoryId == null)
            {
                _logger.LogError($"Cannot retrieve SmsSecuredCategory with categoryId=null");
                throw new ArgumentNullException(nameof(categoryId));
            }

            // Only the listed properties are requested, and these are exactly the ones mapped
            // below.
            const string propList = "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects";
            var scopes = GetFilteredInstances("SMS_SecuredCategory", $"CategoryId = '{EscapeWqlValue(categoryId)}'", propList); 
            foreach (var scope in scopes)
            {
                return new SmsSecuredCategory()
                {
                    CategoryId = scope["CategoryID"].StringValue,
                    CategoryName = scope["CategoryName"].StringValue,
                    CategoryDescription = scope["CategoryDescription"].StringValue,
                    NumberOfAdmins = scope["NumberOfAdmins"].IntegerValue,
                    NumberOfObjects = scope["NumberOfObjects"].IntegerValue
                };
            }

            _logger.LogError($"Cannot retrieve SmsSecuredCategory with categoryId={categoryId}");
            throw new ArgumentOutOfRangeException(nameof(categoryId));
        }

        public SmsSecuredCategory? GetSecurityScopeByName(string categoryName)
        {
            // A blank or whitespace name throws ArgumentNullException even when it is not null.
            if (string.IsNullOrWhiteSpace(categoryName))
            {
                _logger.LogError($"Cannot retrieve SmsSecuredCategory with categoryName=null");
                throw new ArgumentNullException(nameof(categoryName));
            }
            const string propList = "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects";
            
            var scopes = GetFilteredInstances("SMS_SecuredCategory", $"CategoryName = '{EscapeWqlValue(categoryName)}'", propList); 
            foreach (var scope in scopes)
            {
                return new SmsSecuredCategory()
                {
                    CategoryId = scope["CategoryID"].StringValue,
                    CategoryName = scope["CategoryName"].StringValue,
                    CategoryDescription = scope["CategoryDescription"].StringValue,
                    NumberOfAdmins = scope["NumberOfAdmins"].IntegerValue,
                    NumberOfObjects = scope["NumberOfObjects"].IntegerValue
                };
            }

            _logger.LogError($"Cannot retrieve SmsSecuredCategory with categoryName={categoryName}");
            // No match returns null instead of throwing, so callers must check the result.
            return null;
        }

        /// <summary>
        /// Each membership row is mapped to its cached scope by CategoryID. First throws
        /// InvalidOperationException if the row's category is not in the cache, for example a scope
        /// created after the last RefreshSecurityScopes.
        /// </summary>
        public List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            if (objectKey == null)
            {
                _logger.LogError($"Cannot retrieve SMS_SecuredCategoryMembership with objectKey=null");
                throw new ArgumentNullException(nameof(objectKey));
            }

            // The cache check comes before the query because every row returned is looked up in
            // SecurityScopes.
            if (!SecurityScopes.Any())
            {
                _logger.LogError($"Cannot retrieve SMS_SecuredCategoryMembership with objectKey={objectKey} because the list of known SecurityScopes is empty." +
                    $" RefreshSecurityScopes should be called prior to GetSecurityScopeMemberships");
                throw new EmptyListException(nameof(SecurityScopes));
            }

            var memberships = new List<SmsSecuredCategory>();
            var scopeMemberships = GetFilteredInstances("SMS_SecuredCategoryMembership", $"ObjectKey = '{EscapeWqlValue(objectKey)}' AND ObjectTypeId={Convert.ToInt32(objectType)}", "CategoryID, ObjectKey, ObjectTypeID"); 
            foreach (var scope in scopeMemberships)
            {
                memberships.Add(SecurityScopes.First(s => s.CategoryId == scope["CategoryID"].StringValue));
            }

            return memberships;
        }

        /// <summary>
        /// Gets all SMS_SecuredCategoryMembership for a app
        /// </summary>
        /// <param name="application">the application to get memberships for</param>
        /// <returns>A list of ConfigMgrSecuredCategoryMembership</returns>
        public List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application)
        {
            // The application's ModelName is used as the membership object key, as
            // UpdateSecurityScopes does with its model name.
            var objectKey = application.InnerResultObject.PropertyList["ModelName"];  
            return GetSecurityScopeMemberships(objectKey, Enums.ConfigMgrObjectType.Application);
        }

        /// <summary>
        /// Escapes a value for use inside a single-quoted WQL string literal.
        /// </summary>
        private static string EscapeWqlValue(string value)
        {
            // Backslashes are doubled before quotes are escaped; in the other order, the backslash
            // added for each quote would be doubled again. Example: a\b'c becomes a\\b\'c. Null
            // stays null, which string interpolation renders as empty.
            return value?.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }
}
