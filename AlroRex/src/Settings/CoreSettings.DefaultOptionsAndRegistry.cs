/*
 * Part of CoreSettings that saves settings to XML and the registry and lists the settings files on
 * disk. WriteDefaultOptions writes one Options element, and for each vendor it hands the vendor's
 * RightClickOptions to WriteDefaultOptionsForVendor, which writes only values that differ from
 * fixed defaults. The registry methods all go through _velverenRegistryProvider: they read URL and
 * key overrides, publishing kill switches, the parse method and the history CSV folder into
 * CoreSettings properties, and the Write methods store those values back. Most methods log
 * exceptions through the optional _log and do not rethrow them.
 */
using velveren.Logger.Extensions;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;

namespace AlroRex.Settings
{
	public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
	{
		/// <summary>
		/// The "AllVendors" entry is the baseline, and other vendors are written only when their
		/// options differ from it. If the dictionary has no "AllVendors" key, a new
		/// RightClickOptions is the baseline, so a vendor equal to a default instance is left out.
		/// A failure for one vendor is logged and the loop moves on to the next; a failure outside
		/// the loop logs the target and ends the method.
		/// </summary>
		private void WriteDefaultOptions(ref XmlWriter writer, ref Dictionary<string, RightClickOptions> options, ref string target)
		{
			try
			{
				// The baseline is fetched before the loop, so each vendor is compared with the
				// same object.
				RightClickOptions allVendors = options.ContainsKey("AllVendors") ? options["AllVendors"] : new RightClickOptions();

				writer.WriteStartElement("Options");
				writer.WriteAttributeString("target", target);

				foreach (KeyValuePair<string, RightClickOptions> optionPair in options)
				{
					try
					{
						var vendorName = optionPair.Key;
						var vendorOptions = optionPair.Value;

						// Uses RightClickOptions.Equals. The "AllVendors" entry equals itself, so
						// the name check is what keeps it from being marked inherited.
						var inherited = vendorOptions.Equals(allVendors) && vendorName != "AllVendors";

						// Always save AllVendors options, save specific vendor options only if they differ from AllVendors
						if (!inherited || vendorName == "AllVendors")
						{
							writer.WriteStartElement("Vendor");
							writer.WriteAttributeString("name", vendorName);
							writer.WriteAttributeString("inherited", inherited.ToString());
							// The AllVendors element takes its id from AllVendors.AllVendorsId,
							// and every other vendor takes its own VendorId. When the id has no
							// value, the vendorId attribute is left out.
							var vendorId = vendorName == "AllVendors" ? AllVendors.AllVendorsId : vendorOptions.VendorId;
							if (vendorId.HasValue)
								writer.WriteAttributeString("vendorId", vendorId.Value.ToString("D"));
							// The resolvedSnapshot attribute is written only when true, so a
							// missing attribute means false.
							if (vendorOptions.IsResolvedSnapshot)
								writer.WriteAttributeString("resolvedSnapshot", "true");

							// Writes the child elements inside the open Vendor element. This
							// method logs its own errors, so the end element below is still
							// written if it fails.
							WriteDefaultOptionsForVendor(writer, vendorName, vendorOptions);

							writer.WriteEndElement();
						}
					}
					catch (Exception ex)
					{
						_log?.LogError($"An error occurred while saving default options for a vendor: {ex.Message}");
						continue;
					}
				}

				// Closes the Options element opened before the loop.
				writer.WriteEndElement();
			}
			catch (Exception ex)
			{
				_log?.LogError($"An error occurred while saving default options for {target}: {ex.Message}");
			}
		}
		/// <summary>
		/// Writes one element per option, but only when the value differs from its default.
		/// Defaults are false for plain flags, true for the Inherit* flags, MaxRuntime 120,
		/// EstimatedRuntime 5, and the enum defaults named in each test. vendorName is used only in
		/// the error message. An exception stops the rest of this vendor's elements but is not
		/// rethrown.
		/// </summary>
		private void WriteDefaultOptionsForVendor(XmlWriter writer, string vendorName, RightClickOptions options)
		{
			try
			{
				if (options.EnableInstallBehavior)
				{
					writer.WriteElementString("EnableInstallBehavior", Convert.ToString(options.EnableInstallBehavior));
				}
				if (!options.InheritInstallationBehavior)
				{
					writer.WriteElementString("InheritInstallationBehavior", Convert.ToString(options.InheritInstallationBehavior));
				}
				// Example: a MaxRuntime of 90 writes <MaxRuntime>90</MaxRuntime>, while 120 writes
				// nothing.
				if (options.MaxRuntime != 120)
				{
					writer.WriteElementString("MaxRuntime", options.MaxRuntime.ToString());
				}
				if (!options.InheritMaxRuntime)
				{
					writer.WriteElementString("InheritMaxRuntime", Convert.ToString(options.InheritMaxRuntime));
				}
				if (options.EstimatedRuntime != 5)
				{
					writer.WriteElementString("EstimatedRuntime", options.EstimatedRuntime.ToString());
				}
				if (!options.InheritEstimatedRuntime)
				{
					writer.WriteElementString("InheritEstimatedRuntime", Convert.ToString(options.InheritEstimatedRuntime));
				}
				if (options.ConfigMgrAllowUserInteraction)
				{
					writer.WriteElementString("AllowUserInteraction", Convert.ToString(options.ConfigMgrAllowUserInteraction));
				}
				if (!options.InheritUserInteraction)
				{
					writer.WriteElementString("InheritUserInteraction", Convert.ToString(options.InheritUserInteraction));
				}
				// Enum options here are stored as their integer value, not as their name.
				if (options.AppInstallBehavior != ScriptRunnerEnums.InstallationBehavior.System)
				{
					writer.WriteElementString("InstallationBehavior", ((int)options.AppInstallBehavior).ToString());
				}

				// ConfigMgr specific options
				if (options.ConfigMgrAppProgramVisibility != Enums.ProgramVisibility.Normal)
				{
					writer.WriteElementString("ProgramVisibility", ((int)options.ConfigMgrAppProgramVisibility).ToString());
				}
				if (!options.InheritProgramVisibility)
				{
					writer.WriteElementString("InheritProgramVisibility", Convert.ToString(options.InheritProgramVisibility));
				}
				if (options.ConfigMgrAppRestartBehavior != Enums.RestartBehavior.BasedOnExitCode)
				{
					writer.WriteElementString("RestartBehavior", ((int)options.ConfigMgrAppRestartBehavior).ToString());
				}
				if (!options.InheritRestartBehavior)
				{
					writer.WriteElementString("InheritRestartBehavior", Convert.ToString(options.InheritRestartBehavior));
				}
				if (options.ConfigMgrAppLogonRequirement != Enums.LogonRequirement.LoggedOnOrOff)
				{
					writer.WriteElementString("LogonRequirement", ((int)options.ConfigMgrAppLogonRequirement).ToString());
				}
				if (!options.InheritLogonRequirement)
				{
					writer.WriteElementString("InheritLogonRequirement", Convert.ToString(options.InheritLogonRequirement));
				}
				if (options.ExcludedFromAutoEnroll)
				{
					writer.WriteElementString("ExcludedFromAutoEnroll", Convert.ToString(options.ExcludedFromAutoEnroll));
				}


				// The element is written whenever the override is set, even when the flag it
				// writes is false, so an explicit false is kept.
				if (options.DisableSelfUpdaterOverride != null)
				{
					writer.WriteElementString("IsDisableSelfUpdaterEnabled", Convert.ToString(options.IsDisableSelfUpdaterEnabled));
				}
				if (options.IsDeleteShortCutEnabled)
				{
					writer.WriteElementString("IsDeleteShortCutEnabled", Convert.ToString(options.IsDeleteShortCutEnabled));
				}

				// Called for every vendor without a check here; what it writes depends on the
				// policy and on SearchPattern.
				SearchPattern.WriteBlockingProcessManagementPolicy(writer, options.BlockingProcessManagementPolicy);

				// Folder, prefix, verbose and failed-log settings are saved only while logging is
				// enabled, so they are dropped when it is off.
				if (options.LoggingOptions.EnableLogging)
				{
					writer.WriteElementString("IsLoggingEnabled", Convert.ToString(options.LoggingOptions.EnableLogging));
					// A null folder compares as an empty string, so it counts as different from
					// the fixed default path and the element is written.
					if ((options.LoggingOptions.LoggingFolder ?? "") != "C:\\windows\\ccm\\logs\\RallaTixInstallLogs")
					{
						writer.WriteElementString("LoggingFolder", options.LoggingOptions.LoggingFolder);
					}
					if (options.LoggingOptions.PrefixInstallLog)
					{
						writer.WriteElementString("PrefixInstallLog", Convert.ToString(options.LoggingOptions.PrefixInstallLog));
					}
					if (options.LoggingOptions.VerboseLogging)
					{
						writer.WriteElementString("VerboseLogging", Convert.ToString(options.LoggingOptions.VerboseLogging));
					}
					if (!string.IsNullOrEmpty(options.LoggingOptions.FailedInstallationsLogsFolder))
					{
						writer.WriteElementString("FailedInstallLogFolder", options.LoggingOptions.FailedInstallationsLogsFolder);
					}
				}

				if (options.MetaData)
				{
					writer.WriteElementString("MetaData", Convert.ToString(options.MetaData));
				}
				if (!string.IsNullOrEmpty(options.SccmFolder))
				{
					writer.WriteElementString("SccmFolder", options.SccmFolder);
				}
				// Unlike the enums above, this one is written by name through ToString().
				if (options.SccmAppUpdateMode != Enums.UpdateMode.Inherited)
				{
					writer.WriteElementString("SccmAppUpdateMode", options.SccmAppUpdateMode.ToString());
				}
				// The nullable flag is written whenever it is set, as "True" or "False". The three
				// retention details are written only when it is true, and each only if it has a
				// value.
				if (options.EnableSccmAppRetention != null)
				{
					writer.WriteElementString("EnableSccmAppRetention", options.EnableSccmAppRetention.Value.ToString());
					if (options.EnableSccmAppRetention == true)
					{
						if (options.SccmAppRetentionRange != null)
						{
							writer.WriteElementString("AppRetentionRange", options.SccmAppRetentionRange.Value.ToString());
						}
						if (options.SccmAppRetentionRemoveAdminCategories != null)
						{
							writer.WriteElementString("RemoveAdminCategoriesFromRetainedApps", options.SccmAppRetentionRemoveAdminCategories.Value.ToString());
						}
						if (options.SccmAppRetentionDeleteDeployments != null)
						{
							writer.WriteElementString("AppRetentionDeleteDeployments", options.SccmAppRetentionDeleteDeployments.Value.ToString());
						}
					}
				}
				if (options.SccmAppUpgradeDelay != null)
				{
					writer.WriteElementString("SccmAppUpgradeDelay", options.SccmAppUpgradeDelay.Value.ToString());
				}
				// Each collection below is written only when it has entries, so an empty list
				// produces no element.
				if (options.IntuneAssignments.Items.Count > 0)
				{
					SearchPattern.WriteIntuneAssignments(writer, options.IntuneAssignments);
				}
				if (options.IntuneCategoryIDs.Count > 0)
				{
					SearchPattern.WriteCategories(writer, "IntuneCategoryIDs", options.IntuneCategoryIDs);
				}
				if (options.IntuneAppEspIDs.Count > 0)
				{
					SearchPattern.WriteEspIDs(writer, "IntuneAppEspIDs", options.IntuneAppEspIDs);
				}
				// Written only if at least one ID is not "0". An empty list, or one holding only
				// "0" entries, is skipped.
				if (options.IntuneAppRoleScopeTagIds.Any(t => t != "0"))
				{
					SearchPattern.WriteRoleScopeTagIDs(writer, "IntuneRoleScopeTagIDs", options.IntuneAppRoleScopeTagIds);
				}
				// The inherit flag is written only together with a non-empty naming convention, so
				// it is lost when the convention is empty.
				if (!string.IsNullOrEmpty(options.IntuneNamingConvention))
				{
					writer.WriteElementString("IntuneNamingConvention", options.IntuneNamingConvention);
					writer.WriteElementString("InheritIntuneNamingConvention", options.InheritIntuneNamingConvention.ToString());
				}
				if (options.SccmAdminCategories.Count > 0)
				{
					SearchPattern.WriteCategories(writer, "SccmAdminCategories", options.SccmAdminCategories);
				}
				// Same rule as the Intune tags: written only if some ID differs from "SMS00UNA".
				if (options.SccmRoleScopeTagIDs.Any(r => r != "SMS00UNA"))
				{
					SearchPattern.WriteRoleScopeTagIDs(writer, "SccmRoleScopeTagIDs", options.SccmRoleScopeTagIDs);
				}
				if (options.SccmEnforceRoleScopeTags)
				{
					writer.WriteElementString("SccmEnforceRoleScopeTags", Convert.ToString(options.SccmEnforceRoleScopeTags));
				}
				if (options.SccmUserCategories.Count > 0)
				{
					SearchPattern.WriteCategories(writer, "SccmUserCategories", options.SccmUserCategories);
				}
				if (options.EnforceIntuneAssignments)
				{
					writer.WriteElementString("EnforceIntuneAssignments", Convert.ToString(options.EnforceIntuneAssignments));
				}
				if (options.DistributionOverride != null)
				{
					SearchPattern.WriteContentDistributionOverride(writer, options.DistributionOverride);
				}
			}
			catch (Exception ex)
			{
				_log?.LogError($"An error occurred while saving default value for {vendorName}: {ex.Message}");
			}
		}

		/// <summary>
		/// Returns file names relative to the settings root folder, which is read from the "Path"
		/// registry value. The list holds GUID-named files from the root first, then Settings.xml
		/// if it exists, then the localization XML files. It is empty when the registry value is
		/// missing or empty. If an exception occurs, the names gathered so far are returned.
		/// </summary>
		public List<string> GetSettingsFileSet()
		{
			var fileNames = new List<string>();

			var rootFolder = _velverenRegistryProvider.GetRegistryValue("Path");

			if (string.IsNullOrEmpty(rootFolder))
			{
				_log?.LogWarning("Unable to determine the root folder from the registry. Returning an empty file set.");
				return fileNames;
			}

			try
			{
				// Main settings file
				var coreSettingsFile = new FileInfo(System.IO.Path.Combine(rootFolder, "Settings.xml"));
				// This folder is only checked for existence later, so a missing folder adds
				// nothing.
				var localizationsDir = new DirectoryInfo(System.IO.Path.Combine(rootFolder, "Notification Localizations"));

				// For each registered vendor settings file, make sure to add it
				var filesInFolder = new DirectoryInfo(rootFolder).GetFiles();
				foreach (FileInfo vendorFile in filesInFolder)
				{
					string vendorName = System.IO.Path.GetFileNameWithoutExtension(vendorFile.Name);
					// See if Guid
					if (Guid.TryParse(vendorName, out _))
					{
						fileNames.Add(vendorFile.Name);
					}
				}

				if (coreSettingsFile.Exists)
				{
					fileNames.Add(coreSettingsFile.Name);
				}

				// Notification Localizations placed directly in the Settings Root\Notification Localizations
				if (localizationsDir.Exists)
				{
					foreach (var localeFile in localizationsDir.GetFiles("*.xml"))
					{
						// Stored as a relative path that keeps the subfolder, built with the
						// platform separator.
						fileNames.Add(System.IO.Path.Combine("Notification Localizations", localeFile.Name));
					}
				}
			}
			catch (Exception ex)
			{
				_log?.LogException("while building settings file set", ex);
			}

			return fileNames;
		}

		/// <summary>
		/// Calls to this method are dropped unless the caller is built with the DEBUG symbol
		/// defined, so release builds never read these overrides.
		/// </summary>
		[System.Diagnostics.Conditional("DEBUG")]
		private void ReadRegistryCloudUriOverride()
		{
			// CloudUriOverride sets every API base URL at once. The specific overrides below run
			// afterwards and replace it for their own API, so this order must be kept.
			var cloudApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("CloudUriOverride", "");
			if (!string.IsNullOrEmpty(cloudApiOverride))
			{
				_log?.LogWarning("CloudUriOverride registry value found: " + cloudApiOverride);
				CloudBaseUrl = cloudApiOverride;
				SettingsApiBaseUrl = cloudApiOverride;
				CatalogApiBaseUrl = cloudApiOverride;
				GeoApiBaseUrl = cloudApiOverride;
				StorageApiBaseUrl = cloudApiOverride;
				StorageUploadApiBaseUrl = cloudApiOverride;
				UsersApiBaseUrl = cloudApiOverride;
				MigrationApiBaseUrl = cloudApiOverride;
			}

			var settingsApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("SettingsApiUriOverride", "");
			if (!string.IsNullOrEmpty(settingsApiOverride))
			{
				_log?.LogWarning("SettingsApiUriOverride registry value found: " + settingsApiOverride);
				SettingsApiBaseUrl = settingsApiOverride;
			}

			var catalogApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("CatalogApiUriOverride", "");
			if (!string.IsNullOrEmpty(catalogApiOverride))
			{
				_log?.LogWarning("CatalogApiUriOverride registry value found: " + catalogApiOverride);
				CatalogApiBaseUrl = catalogApiOverride;
			}

			var geoApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("GeoApiUriOverride", "");
			if (!string.IsNullOrEmpty(geoApiOverride))
			{
				_log?.LogWarning("GeoApiUriOverride registry value found: " + geoApiOverride);
				GeoApiBaseUrl = geoApiOverride;
			}

			var storageApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("StorageApiUriOverride", "");
			if (!string.IsNullOrEmpty(storageApiOverride))
			{
				_log?.LogWarning("StorageApiUriOverride registry value found: " + storageApiOverride);
				StorageApiBaseUrl = storageApiOverride;
			}

			var storageUploadApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("StorageUploadApiUriOverride", "");
			if (!string.IsNullOrEmpty(storageUploadApiOverride))
			{
				_log?.LogWarning("StorageUploadApiUriOverride registry value found: " + storageUploadApiOverride);
				StorageUploadApiBaseUrl = storageUploadApiOverride;
			}

			var usersApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("UsersApiUriOverride", "");
			if (!string.IsNullOrEmpty(usersApiOverride))
			{
				_log?.LogWarning("UsersApiUriOverride registry value found: " + usersApiOverride);
				UsersApiBaseUrl = usersApiOverride;
			}

			var migrationApiOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("MigrationApiUriOverride", "");
			if (!string.IsNullOrEmpty(migrationApiOverride))
			{
				_log?.LogWarning("MigrationApiUriOverride registry value found: " + migrationApiOverride);
				MigrationApiBaseUrl = migrationApiOverride;
			}
			// The client ID and scope overrides are independent of the URL overrides and are
			// applied only when not empty.
			var aadClientIdOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("AadClientIdOverride", "");
			if (!string.IsNullOrEmpty(aadClientIdOverride))
			{
				_log?.LogWarning("AadClientIdOverride registry value found: " + aadClientIdOverride);
				AadClientId = aadClientIdOverride;
			}

			var aadUserImpersonationScopeOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("AadUserImpersonationScope", "");
			if (!string.IsNullOrEmpty(aadUserImpersonationScopeOverride))
			{
				_log?.LogWarning("AadUserImpersonationScope registry value found: " + aadUserImpersonationScopeOverride);
				AadUserImpersonationScope = aadUserImpersonationScopeOverride;
			}

			// Only the key itself is kept out of the log; the override values above are logged in
			// full.
			var saasApiKeyOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("SaaSApiKeyOverride", "");
			if (!string.IsNullOrEmpty(saasApiKeyOverride))
			{
				// Do not log the actual API key value
				_log?.LogWarning("SaaSApiKeyOverride registry value found; using the override without logging its value.");
				CloudApiKey = saasApiKeyOverride;
			}
		}

		/// <summary>
		/// Any stored value other than "0" disables the feature, so "1", "true" or an empty string
		/// all count. The flags are only ever set to true here, never cleared, so "0" or a missing
		/// value leaves a flag set elsewhere unchanged. Errors are logged and later flags are
		/// skipped.
		/// </summary>
		private void ReadRegistryDisabledFeatures()
		{
			try
			{
				// Apply registry-based disable values at runtime
				var wsusReg = _velverenRegistryProvider.GetRegistryValueOrDefault("DisableWsusPublishing", "0");
				var disableWsusFromRegistry = wsusReg != "0";
				if (disableWsusFromRegistry)
				{
					DisableWsusFeature = true;
					_log?.LogDebug("Wsus Publishing is disabled by registry value");
				}

				var sccmReg = _velverenRegistryProvider.GetRegistryValueOrDefault("DisableSccmPublishing", "0");
				var disableSccmFromRegistry = sccmReg != "0";
				if (disableSccmFromRegistry)
				{
					DisableSccmFeature = true;
					_log?.LogDebug("Sccm Publishing is disabled by registry value");
				}

				var intuneReg = _velverenRegistryProvider.GetRegistryValueOrDefault("DisableIntunePublishing", "0");
				var disableIntuneFromRegistry = intuneReg != "0";
				if (disableIntuneFromRegistry)
				{
					DisableIntuneFeature = true;
					_log?.LogDebug("Intune Publishing is disabled by registry value");
				}
				_log?.LogDebug($"Read disabled features from registry. DisableWsusPublishing={(disableWsusFromRegistry ? 1 : 0)}, DisableSccmPublishing={(disableSccmFromRegistry ? 1 : 0)}, DisableIntunePublishing={(disableIntuneFromRegistry ? 1 : 0)}");
			}
			catch (Exception ex)
			{
				_log?.LogError($"An error occurred while reading disabled features in registry: {ex.Message}");
			}
		}
		/// <summary>
		/// Stores each flag as "1" or "0", which ReadRegistryDisabledFeatures reads back as
		/// disabled or unchanged. SetRegistryValue is called once per flag, so a failure partway
		/// leaves the earlier flags written.
		/// </summary>
		public void WriteRegistryDisabledFeatures()
		{
			try
			{
				_velverenRegistryProvider.SetRegistryValue("DisableSccmPublishing", (DisableSccmFeature ? 1 : 0).ToString());
				_velverenRegistryProvider.SetRegistryValue("DisableWsusPublishing", (DisableWsusFeature ? 1 : 0).ToString());
				_velverenRegistryProvider.SetRegistryValue("DisableIntunePublishing", (DisableIntuneFeature ? 1 : 0).ToString());
				_log?.LogDebug($"Wrote disabled features to registry. DisableSccmPublishing={(DisableSccmFeature ? 1 : 0)}, DisableWsusPublishing={(DisableWsusFeature ? 1 : 0)}, DisableIntunePublishing={(DisableIntuneFeature ? 1 : 0)}");
			}
			catch (Exception ex)
			{
				_log?.LogError($"An error occurred while setting disabled features in registry: {ex.Message}");
			}
		}

		/// <summary>
		/// Unlike the disabled features, this assigns both ways: "0" or a missing value sets false,
		/// and anything else sets true.
		/// </summary>
		private void ReadRegistryParseMethod()
		{
			var seqReg = _velverenRegistryProvider.GetRegistryValueOrDefault("UseSequentialMethod", "0");
			UseSequentialMethod = seqReg != "0";
		}

		private void ReadRegistryPublishingHistoryCsvFilePath()
		{
			// The current value is passed as the default, so when the registry has no entry the
			// existing location is kept.
			PublishingHistoryCsvFileLocation = _velverenRegistryProvider.GetRegistryValueOrDefault("PublishingHistoryCSVFolder", PublishingHistoryCsvFileLocation);
		}

		private void WriteRegistryPublishingHistoryCsvFilePath()
		{
			_velverenRegistryProvider.SetRegistryValue("PublishingHistoryCSVFolder", PublishingHistoryCsvFileLocation);
		}

		/// <summary>
		/// Copies tenants from another settings object into this one and returns only the tenants
		/// actually added. A tenant is skipped when its authentication settings still have default
		/// values, or when its Authority matches a tenant already in this list; a null Authority
		/// compares as an empty string. The check runs against the growing list, so a second source
		/// tenant with the same Authority is also skipped.
		/// </summary>
		public List<Tenant> ImportIntuneTenants(CoreSettings settings)
		{
			var tenants = new List<Tenant>();

			foreach (Tenant tenant in settings.IntuneTenants)
			{
				if (!tenant.AuthenticationSettings.HasDefaultValues)
				{
					var alreadyListed = IntuneTenants.Any(t => (t.AuthenticationSettings.Authority ?? "") == (tenant.AuthenticationSettings.Authority ?? ""));
					if (alreadyListed)
					{
						_log?.LogInformation(tenant.AuthenticationSettings.FriendlyName + " is already listed in the current settings.");
						continue;
					}

					_log?.LogDebug("Importing: " + tenant.AuthenticationSettings.FriendlyName);

					// The application secret is cleared before the tenant is added, so imported
					// tenants never carry the source secret.
					tenant.AuthenticationSettings.ApplicationSecret = string.Empty;

					// The same tenant object goes into both this settings' list and the returned
					// list.
					IntuneTenants.Add(tenant);
					tenants.Add(tenant);
				}
			}

			return tenants;
		}
	}
}
