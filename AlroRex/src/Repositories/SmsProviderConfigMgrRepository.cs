/*
 * Keeps one cached WQL connection to a ConfigMgr SMS Provider and uses it to read and change
 * security scopes and the objects assigned to them. The constructor connects once if the settings
 * policy calls for it, and connects again each time core settings are saved. EnsureConnection
 * compares the requested provider, user and password hash with those of the live connection, drops
 * a stale connection and opens a new one. After connecting it reads the support ID, site code,
 * site version and console version, which decide whether install behavior is supported. Membership
 * lookups and scope updates depend on SecurityScopes, which only RefreshSecurityScopes fills.
 */
using Microsoft.ConfigurationManagement.ApplicationManagement;
using AlroRex.ConfigMgr;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TordeNia.ConfigMgr;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.ServiceProcess;
using System.Text;
using WqlConnection = Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine.WqlConnectionManager;
using WqlResultObject = Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine.WqlResultObject;

namespace AlroRex.Repositories
{
	public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
	{
		private const string ADMIN_COMMENT = "Created by RallaTix Version";
		private readonly ICoreSettingsService _coreSettingsService;
		private readonly IEventAggregator _eventAggregator;
		private readonly VelverenLogger _logger;
		private WqlConnection _connectionManager;
		/// <summary>
		/// Version of the running assembly as a string, read once per instance.
		/// </summary>
		private readonly string publishedByVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
		/// <summary>
		/// Install behavior needs both this console minimum and the site minimum below to be met;
		/// see the check after connecting.
		/// </summary>
		private readonly Version _min_console_version_for_install_behavior = new Version("5.00.8498.1500");
		private readonly Version _min_site_version_for_install_behavior = new Version("5.00.8498.1000");
		/// <summary>
		/// These four values and supportsInstallBehavior are set only after a successful connect,
		/// and InvalidateConnection does not clear them.
		/// </summary>
		private Version consoleVersion;
		private string supportId;
		private string siteCode;
		private Version siteVersion;
		private bool supportsInstallBehavior;
		/// <summary>
		/// Identity of the live connection, used by ConnectionSettingsChanged. The password is kept
		/// only as a hash, and all three are cleared together with _connectionManager.
		/// </summary>
		private string _connectedSmsProviderName;
		private string _connectedUserName;
		private string _connectedPasswordHash;

		/// <summary>
		/// In-memory cache of the <see cref="SmsSecuredCategory"/> collection available on the SMS Provider.
		/// It is out of date if <see cref="RefreshSecurityScopes"/> has not been run
		/// </summary>
		public List<SmsSecuredCategory> SecurityScopes { get; } = new List<SmsSecuredCategory>();

		/// <summary>
		/// Settings are read fresh on each call rather than copied, so the handler subscribed here
		/// always sees the saved values.
		/// </summary>
		public SmsProviderConfigMgrRepository(ICoreSettingsService coreSettingsService,
			IEventAggregator eventAggregator,
			ILoggerFactory loggerFactory)
		{
			_coreSettingsService = coreSettingsService;
			// The logger is named after the runtime type, so a derived class logs under its own
			// name.
			_logger = loggerFactory.CreateInstance(this.GetType().Name);
			_eventAggregator = eventAggregator;

			// Try to establish initial connection to SMS Provider
			SetupSmsProvider();

			// Subscribe to settings changes to reconnect when SMS Provider settings change
			_eventAggregator.Subscribe<CoreSettingsSavedEvent>(e => SetupSmsProvider());
		}

		/// <summary>
		/// Errors are logged and swallowed, so neither the constructor nor the settings-saved
		/// handler throws; the next EnsureConnection call tries again.
		/// </summary>
		private void SetupSmsProvider()
		{
			var shouldConnect = ShouldConnect(out var connectionReason);

			// When no feature needs ConfigMgr, it returns without touching an existing connection,
			// which stays open.
			if (!shouldConnect)
			{
				_logger.LogDebug($"No enabled feature requires ConfigMgr - skipping the SMS Provider connection.");
				return;
			}

			// Incomplete settings skip the connect without logging an error.
			if (IsConfigured())
			{
				_logger.LogDebug($"Connecting to the SMS Provider because {connectionReason}.");

				try
				{
					EnsureConnection();
				}
				catch (Exception ex)
				{
					_logger.LogException("while establishing initial connection to the SMS Provider", ex);
				}
			}
		}

		/// <summary>
		/// Virtual so that a derived class can replace the policy decision.
		/// </summary>
		protected virtual bool ShouldConnect(out string reason) => ConfigMgrConnectionPolicy.IsConnectionNeeded(_coreSettingsService.GetCoreSettings(), out reason);

		protected CoreSettings CurrentCoreSettings => _coreSettingsService.GetCoreSettings();

		/// <summary>
		/// These properties read the settings on every access, so the parameterless
		/// EnsureConnection always uses the latest saved values.
		/// </summary>
		private string password { get => _coreSettingsService.GetCoreSettings().SmsPassword; }
		private string smsProviderName { get => _coreSettingsService.GetCoreSettings().SmsProviderName; }
		private string userName { get => _coreSettingsService.GetCoreSettings().SmsLogin; }

		/// <summary>
		/// Does nothing when there is no connection. A failed Dispose is only logged, and the state
		/// is cleared anyway so the next call reconnects.
		/// </summary>
		public void InvalidateConnection()
		{
			if (_connectionManager != null)
			{
				_logger?.LogInformation($"Clearing existing SMS Provider connection to '{_connectedSmsProviderName}' (User: {_connectedUserName ?? "SYSTEM"})");

				try
				{
					_connectionManager.Dispose();
					_logger?.LogDebug("Previous SMS Provider connection manager disposed successfully");
				}
				catch (Exception ex)
				{
					_logger?.LogWarning($"Error disposing previous SMS Provider connection manager: {ex.Message}");
				}

				_connectionManager = null;
				_connectedSmsProviderName = null;
				_connectedUserName = null;
				_connectedPasswordHash = null;

				_logger?.LogInformation("SMS Provider connection cleared - new connection will be established on next operation");
			}
		}

		/// <summary>
		/// Provider names are compared after resolving localhost to the machine name, ignoring
		/// case. User names ignore case and treat null as empty. Passwords are compared by hash.
		/// Example: connected as "localhost" with user null, then asked for the machine name with
		/// user "": nothing has changed.
		/// </summary>
		private bool ConnectionSettingsChanged(string smsProvider, string username, string password)
		{
			var normalizedProviderName = NetUtil.ResolveLocalhostToMachineName(smsProvider);
			var connectedNormalizedName = string.IsNullOrEmpty(_connectedSmsProviderName) ?
				null :
				NetUtil.ResolveLocalhostToMachineName(_connectedSmsProviderName);

			var smsProviderChanged = !string.Equals(normalizedProviderName, connectedNormalizedName, StringComparison.OrdinalIgnoreCase);
			var userNameChanged = !string.Equals(username ?? string.Empty, _connectedUserName ?? string.Empty, StringComparison.OrdinalIgnoreCase);
			var passwordHash = GetPasswordHash(password);
			var passwordChanged = !string.Equals(passwordHash, _connectedPasswordHash, StringComparison.Ordinal);

			if (smsProviderChanged || userNameChanged || passwordChanged)
			{
				// Log if password has changed
				if (passwordChanged && !string.IsNullOrEmpty(username))
				{
					_logger?.LogInformation("SMS Provider password changed");
				}

				return true;
			}

			return false;
		}

		/// <summary>
		/// Null and empty both give an empty string, so they match each other. Any other value
		/// becomes the Base64 text of the SHA-256 hash of its UTF-8 bytes, which is always 44
		/// characters.
		/// </summary>
		internal static string GetPasswordHash(string password)
		{
			if (string.IsNullOrEmpty(password))
			{
				return string.Empty;
			}

			using (var sha256 = SHA256.Create())
			{
				var passwordBytes = Encoding.UTF8.GetBytes(password);
				var hashBytes = sha256.ComputeHash(passwordBytes);
				return Convert.ToBase64String(hashBytes);
			}
		}

		public bool IsConfigured()
		{
			return IsConfigured(smsProviderName, userName, password);
		}

		/// <summary>
		/// A provider name is required. A blank user means the SYSTEM account, which needs no
		/// password, while a named user needs a password. Examples: ("srv", "", "") gives true,
		/// ("srv", "admin", "") gives false and ("", "admin", "pw") gives false.
		/// </summary>
		private bool IsConfigured(string smsProvider, string username, string password)
		{
			return !string.IsNullOrWhiteSpace(smsProvider) &&
				(string.IsNullOrWhiteSpace(username) || // using SYSTEM account
				(
					!string.IsNullOrWhiteSpace(username) &&
					!string.IsNullOrWhiteSpace(password)
				));
		}

		/// <summary>
		/// This can open a connection as a side effect, and any exception thrown while connecting
		/// is reported as false.
		/// </summary>
		public bool IsConnected()
		{
			if (!IsConfigured())
			{
				return false;
			}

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
		/// Uses the saved settings and lets the discovered support ID be written back to them.
		/// </summary>
		public void EnsureConnection()
		{
			EnsureConnection(smsProviderName, userName, password, persistSupportId: true);
		}

		/// <summary>
		/// Uses caller-supplied credentials and never writes the support ID into settings.
		/// </summary>
		public void EnsureConnection(string smsProvider, string username, string password)
		{
			EnsureConnection(smsProvider, username, password, persistSupportId: false);
		}

		private void EnsureConnection(string smsProvider, string username, string password, bool persistSupportId)
		{
			try
			{
				if (!IsConfigured(smsProvider, username, password))
				{
					throw new ConfigMgrNotConfiguredException();
				}

				// The name is resolved before it is compared and stored, so the stored name is the
				// machine name and not "localhost".
				smsProvider = NetUtil.ResolveLocalhostToMachineName(smsProvider);

				// Check if connection settings have changed and invalidate if so
				if (_connectionManager != null && ConnectionSettingsChanged(smsProvider, username, password))
				{
					_logger?.LogInformation("SMS Provider connection settings have changed. Invalidating existing connection.");
					InvalidateConnection();
				}

				// A new connection is opened when there is none, or when CanGetSite fails on the
				// existing one.
				if (_connectionManager == null || !CanGetSite())
				{
					// The connection must have timed out
					try
					{
						if (_connectionManager == null || !CanGetSite())
						{
							// The manager is assigned before Connect. Every failure path sets it
							// back to null so that a half-made connection is not reused.
							_connectionManager = new WqlConnection();

							using (_logger?.StartPerfTimer($"Getting the list of SMS_ProviderLocation from [{smsProvider}]"))
							{
								if (!string.IsNullOrEmpty(username))
								{
									if (!string.IsNullOrEmpty(password))
									{
										_logger?.LogDebug($"Username={username} and provided password");
									}
									else
									{
										_logger?.LogDebug($"Username={username} and no password");
									}

									// A false result from Connect counts as a credential failure
									// and is raised as UnauthorizedAccessException.
									var isAuthorizedConnection = _connectionManager.Connect(smsProvider, username, password);

									if (!isAuthorizedConnection)
									{
										_connectionManager = null;
										_logger?.LogError("Failed to connect to the SMS Provider with the provided credentials");
										throw new UnauthorizedAccessException("Failed to connect to the SMS Provider with the provided credentials");
									}
								}
								else
								{
									_logger?.LogDebug($"Using SYSTEM account");
									try
									{
										// On the SYSTEM path any exception, including the one
										// thrown just below, nulls the manager and is rethrown to
										// the outer handlers.
										var isSystemAccountAuthorized = _connectionManager.Connect(smsProvider);

										if (!isSystemAccountAuthorized)
										{
											_connectionManager = null;
											_logger?.LogError("Failed to connect to the SMS Provider as SYSTEM");
											throw new UnauthorizedAccessException("Failed to connect to the SMS Provider as SYSTEM");
										}
									}
									catch (Exception ex)
									{
										_connectionManager = null;
										_logger?.LogException($"while connecting to {smsProvider} using the SYSTEM account", ex);
										throw;
									}
								}
							}

							// Track the successfully connected SMS Provider
							_connectedSmsProviderName = smsProvider;
							// Recorded only after Connect succeeds, so a later settings change can
							// be detected by ConnectionSettingsChanged.
							_connectedUserName = username;
							_connectedPasswordHash = GetPasswordHash(password);

							_logger?.LogDebug($"SMS Provider Connection Manager Properties");

							// Strings are IEnumerable too, so they are excluded here and logged
							// as-is. Other collections are joined, with null items shown as
							// "null"; for example a string array {"a", null} logs "a, null".
							foreach (var property in _connectionManager.NamedValueDictionary)
							{
								if (property.Value is System.Collections.IEnumerable enumerable && !(property.Value is string))
								{
									// Try to make it readable if it's a collection and not a string
									var readableCollection = new List<string>();
									foreach (var item in enumerable)
									{
										readableCollection.Add(item?.ToString() ?? "null");
									}

									_logger?.LogDebug($"Property: {property.Key} - Value: {string.Join(", ", readableCollection)}");
								}
								else
								{
									// It's a string or can't be converted to a collection
									_logger?.LogDebug($"Property: {property.Key} - Value: {property.Value}");
								}
							}

							_logger?.LogInformation($"ConfigMgr WqlConnection requested from {smsProvider} and created to {_connectionManager.NamedValueDictionary["ProviderMachineName"]}");

							supportId = GetConfigMgrSupportId(); // SMS_ProviderLocation
							siteCode = _connectionManager.NamedValueDictionary["ConnectedSiteCode"].ToString();
							// Version parsing throws if the reported site version is not a dotted
							// version, which sends control to the catch below and drops the
							// connection.
							siteVersion = new Version(_connectionManager.NamedValueDictionary["ConnectedSiteVersion"].ToString());
							consoleVersion = AssemblyResolver.GetAdminConsoleVersion(_logger);
							// Example: site 5.00.8498.1000 with console 5.00.8498.1500 gives true.
							// A console of 5.00.8498.1400 gives false even though the site
							// qualifies.
							supportsInstallBehavior = siteVersion >= _min_site_version_for_install_behavior && consoleVersion >= _min_console_version_for_install_behavior;
						}
					}
					catch (Exception ex)
					{
						_logger?.LogException("while ensuring connection to ConfigMgr SMS Provider", ex);

						// Clean up the connection manager to prevent reuse

						if (_connectionManager != null)
						{
							// Clears the manager and the connection identity but keeps the earlier
							// site data; the exception is then rethrown.
							_connectionManager = null;
							_connectedSmsProviderName = null;
							_connectedUserName = null;
							_connectedPasswordHash = null;
						}

						throw;
					}
				}

				// Runs on every call, even when an existing connection is reused, and passes the
				// support ID from the last successful connect.
				PersistSmsSiteIdIfNeeded(_coreSettingsService, _logger, supportId, persistSupportId);
			}
			catch (Exception ex)
			{
				_logger?.LogException("while ensuring connection to ConfigMgr SMS Provider", ex);
				throw;
			}
		}

		/// <summary>
		/// Writes only when persisting is requested, the value is not blank and it differs,
		/// ignoring case, from the stored SmsSiteId. Failures are logged and never thrown.
		/// </summary>
		internal static void PersistSmsSiteIdIfNeeded(ICoreSettingsService coreSettingsService,
			VelverenLogger logger,
			string discoveredSupportId,
			bool persistSupportId)
		{
			if (!persistSupportId || string.IsNullOrWhiteSpace(discoveredSupportId))
			{
				return;
			}

			var currentSettings = coreSettingsService.GetCoreSettings();
			if (string.Equals(currentSettings.SmsSiteId, discoveredSupportId, StringComparison.InvariantCultureIgnoreCase))
			{
				return;
			}

			var previousSupportId = currentSettings.SmsSiteId;
			var previousEncryptedSupportId = currentSettings.SmsSiteIdEncrypted;
			var persisted = false;

			try
			{
				currentSettings.SmsSiteId = discoveredSupportId;
				var persistResult = coreSettingsService.SaveCoreSettings(currentSettings);
				// A null save result counts as a failure.
				if (persistResult?.Success == true)
				{
					persisted = true;
					return;
				}

				if (logger != null)
				{
					logger.LogError("Failed to persist the ConfigMgr support ID after connecting to the SMS Provider. " + (persistResult?.ToLogString() ?? "No settings save result was returned."));
				}
			}
			catch (Exception persistEx)
			{
				if (logger != null)
				{
					logger.LogException("while persisting the ConfigMgr support ID after connecting to the SMS Provider", persistEx);
				}
			}
			finally
			{
				// On any failure both the plain and encrypted fields are put back on the settings
				// object, so it does not keep a value that was not saved.
				if (!persisted)
				{
					currentSettings.SmsSiteId = previousSupportId;
					currentSettings.SmsSiteIdEncrypted = previousEncryptedSupportId;
				}
			}
		}

		private static string EscapeWqlString(string value)
		{
			// Backslashes are doubled before quotes are escaped; reversing the order would double
			// the backslash added for each quote. Examples: it's becomes it\'s, a\b becomes a\\b,
			// and null stays null.
			return value?.Replace("\\", "\\\\").Replace("'", "\\'");
		}

		/// <summary>
		/// Clears any existing value in <see cref="SecurityScopes"/> and pulls the current available scopes from the SMS Provider
		/// </summary>
		public void RefreshSecurityScopes()
		{
			// If GetSecurityScopes throws after the Clear, the list stays empty, and
			// UpdateSecurityScopes and GetSecurityScopeMemberships then throw EmptyListException.
			SecurityScopes.Clear();
			SecurityScopes.AddRange(GetSecurityScopes());
		}

		public void RemoveObjectScope(string scopeId, string objectKey, ConfigMgrObjectType objectType)
		{
			// Builds an instance path keyed on all three properties of the membership class, with
			// the object type written as the enum's integer value.
			var query = $"SMS_SecuredCategoryMembership.CategoryID='{EscapeWqlString(scopeId)}',ObjectKey='{EscapeWqlString(objectKey)}',ObjectTypeId={Convert.ToInt32(objectType)}";
			var instance = GetInstanceByIdentifier(query);
			if (instance == null)
			{
				// A missing membership raises an exception instead of being ignored.
				throw new ArgumentOutOfRangeException("Unable to find matching scope, object, and object type.");
			}
			instance.Delete();
		}

		/// <summary>
		/// This method updates security scopes. The caller should call <see cref="RefreshSecurityScopes"/> first to have the most recent official list
		/// of available security scopes from the CM Provider site
		/// </summary>
		/// <param name="packageID"></param>
		/// <param name="sccmAppRoleScopeTagIds"></param>
		public void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes)
		{
			if (packageID == null)
			{
				_logger.LogError($"Cannot update security scopes for packageID=null");
				throw new ArgumentNullException(nameof(packageID));
			}

			if (!SecurityScopes.Any())
			{
				_logger.LogError($"Cannot update Security Scopes for packageID={packageID} because the list of known SecurityScopes is empty." +
					 $"RefreshSecurityScopes should be called prior to UpdateSecurityScopes");
				throw new EmptyListException(nameof(SecurityScopes));
			}

			var applicationModelName = GetApplicationModelNameFromPackageId(packageID);
			var app = GetApplicationFromModelName(applicationModelName);

			// Throws InvalidCastException if the wrapped object is not an Application.
			var aplication = (Application)app.InnerAppManObject;

			// Requested IDs that are not in the cached SecurityScopes are dropped. The query is
			// lazy, so it is evaluated again each time it is used below.
			var scopes = SecurityScopes.Where(s => sccmAppRoleScopeTagIds.Contains(s.CategoryId));
			var missingScopes = GetMissingScopes(applicationModelName, ConfigMgrObjectType.SMS_Application, scopes);

			foreach (var scope in missingScopes)
			{
				_logger.LogInformation($"Adding a missing security scope to {aplication.Title}: {scope.CategoryName}");
				// A failed add is not caught and stops the update, unlike the removals below.
				AddObjectToSecurityScope(scope.CategoryId, applicationModelName, ConfigMgrObjectType.SMS_Application);
			}

			if (enforceScopes)
			{
				_logger.LogDebug($"Product is configured to enforce selected scopes. Checked for unexpected scopes");

				// Check that we don't have too many security scopes. This could happen if 
				// - SCCM was initially defined to have 2 scopes
				// - 1 scope was removed from the list of selected scopes
				// - Enforcement was turned on
				var extraScopes = GetExtraScopes(applicationModelName, ConfigMgrObjectType.SMS_Application, scopes);
				if (extraScopes.Any())
				{
					_logger.LogInformation($"Identified {extraScopes.Count()} unneeded scopes and Enforce Scopes is true.");
					foreach (var scope in extraScopes)
					{
						_logger.LogInformation($"Removing {scope.CategoryName} from {aplication.Name}");
						// A failed removal is logged and skipped, so the remaining extra scopes
						// are still processed.
						try
						{
							RemoveObjectScope(scope.CategoryId, applicationModelName, ConfigMgrObjectType.SMS_Application);
						}
						catch (Exception ex)
						{
							_logger.LogException($"while trying to remove scope {scope.CategoryName} from {aplication.Name}", ex);
						}
					}
				}
			}
		}

		public void AddObjectToSecurityScope(string scopeId, string objectKey, ConfigMgrObjectType objectType)
		{
			var instance = CreateInstance("SMS_SecuredCategoryMembership");
			instance["CategoryID"].StringValue = scopeId;
			instance["ObjectKey"].StringValue = objectKey;
			// ObjectTypeID is written as the string form of the enum's integer value.
			instance["ObjectTypeID"].StringValue = Convert.ToInt32(objectType).ToString();
			instance.Put();
		}

		public SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription)
		{
			var instance = CreateInstance("SMS_SecuredCategory");

			instance["CategoryName"].StringValue = scopeName;
			instance["CategoryDescription"].StringValue = scopeDescription;
			instance.Put();
			// Get reloads the saved instance so that CategoryID can be read from it after Put.
			instance.Get();

			return new SmsSecuredCategory()
			{
				CategoryId = instance.Properties["CategoryID"].StringValue,
				CategoryName = scopeName,
				CategoryDescription = scopeDescription
			};
		}

		/// <summary>
		/// A null ID, an unknown ID and a built-in scope each raise an exception before anything is
		/// deleted.
		/// </summary>
		public void DeleteSecurityScope(string scopeId)
		{
			if (scopeId == null)
			{
				_logger.LogError($"Cannot delete security scope with scopeId=null.");
				throw new ArgumentNullException(nameof(scopeId));
			}

			var query = $"SMS_SecuredCategory.CategoryID='{EscapeWqlString(scopeId)}'";
			var instance = GetInstanceByIdentifier(query);
			if (instance == null)
			{
				throw new ArgumentOutOfRangeException(nameof(scopeId));
			}
			if (instance.Properties["IsBuiltIn"].BooleanValue)
			{
				throw new ArgumentOutOfRangeException(nameof(scopeId), "Deleting a built-in security scope is not allowed.");
			}

			instance.Delete();
		}

		public SmsSecuredCategory GetSecurityScope(string categoryId)
		{
			if (categoryId == null)
			{
				_logger.LogError($"Cannot retrieve SmsSecuredCategory with categoryId=null");
				throw new ArgumentNullException(nameof(categoryId));
			}

			var result = GetFilteredInstances("SMS_SecuredCategory", $"CategoryId = '{EscapeWqlString(categoryId)}'", "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects");

			// Only the first matching instance is used. If there is none, the method throws,
			// unlike GetSecurityScopeByName, which returns null.
			foreach (var scope in result)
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

		public SmsSecuredCategory GetSecurityScopeByName(string categoryName)
		{
			// Blank names are rejected as well as null, although the log message only mentions
			// null.
			if (string.IsNullOrWhiteSpace(categoryName))
			{
				_logger.LogError($"Cannot retrieve SmsSecuredCategory with categoryName=null");
				throw new ArgumentNullException(nameof(categoryName));
			}

			var result = GetFilteredInstances("SMS_SecuredCategory", $"CategoryName = '{EscapeWqlString(categoryName)}'", "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects");

			foreach (var scope in result)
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

			return null;
		}

		/// <summary>
		/// Get the list of <see cref="SmsSecuredCategory"/> to which an object is assigned
		/// <seealso cref="RefreshSecurityScopes"/>
		/// </summary>
		/// <param name="objectKey">e.g. an Application's Model Name</param>
		/// <param name="objectType">Application/Package/etc</param>
		/// <returns></returns>
		public List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, ConfigMgrObjectType objectType)
		{
			// Each membership is mapped to the cached SecurityScopes entry with the same category
			// ID.
			if (objectKey == null)
			{
				_logger.LogError($"Cannot retrieve SMS_SecuredCategoryMembership with objectKey=null");
				throw new ArgumentNullException(nameof(objectKey));
			}

			if (!SecurityScopes.Any())
			{
				_logger.LogError($"Cannot retrieve SMS_SecuredCategoryMembership with objectKey={objectKey}" +
					$" because the list of known SecurityScopes is empty. RefreshSecurityScopes should be called prior to GetSecurityScopeMemberships");
				throw new EmptyListException(nameof(SecurityScopes));
			}

			var objectScopes = new List<SmsSecuredCategory>();

			var result = GetFilteredInstances("SMS_SecuredCategoryMembership",
				$"ObjectKey = '{EscapeWqlString(objectKey)}' AND ObjectTypeId={Convert.ToInt32(objectType)}", "CategoryID, ObjectKey, ObjectTypeID");

			foreach (var scope in result)
			{
				// First throws InvalidOperationException if a membership points at a scope that is
				// not cached, for example one created after the last refresh.
				objectScopes.Add(SecurityScopes.First(s => s.CategoryId == scope["CategoryID"].StringValue));
			}

			return objectScopes;
		}

		public List<SmsSecuredCategory> GetSecurityScopeMemberships(Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation.AppManWrapper application)
		{
			// The application's ModelName is used as the membership ObjectKey.
			var applicationModelName = application.InnerResultObject.PropertyList["ModelName"];

			return GetSecurityScopeMemberships(applicationModelName, ConfigMgrObjectType.SMS_Application);
		}
	}
}
