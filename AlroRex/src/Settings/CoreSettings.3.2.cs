/*
 * Loads the core settings from an XML file or stream, checks the document's root and encryption
 * verifier, copies each recognised element into properties, and writes settings back with an
 * optional throttled backup. A load waits for the file to be unlocked, clears CveToImport, may
 * read registry-disabled features, validates, applies elements in a fixed order, derives sync
 * schedules from legacy values, then applies registry overrides. The registry steps run only when
 * strict loading is off. Each load's finally block adds a placeholder Intune tenant when none
 * exist and reports the _unreadableSecretCount tally. Saving holds _settingSaveLocker, snapshots
 * the current settings files to a temp folder before writing, then hands the snapshot to a
 * background task that builds a CAB archive under _backupSemaphore.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

using Microsoft.Win32;

using AlroRex.Utilities;

using TallaLin.Implementations;

using PelbeFen;

using CylaTra;

using TordeNia.Intune;
using TordeNia.Settings;
using TordeNia.Utility;

using evlaDex.Shared.Models;

using velveren.Logger.Extensions;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Reads SettingsPath into this instance. With _throwOnLoadFailure false, every failure is
        /// logged and swallowed, and the instance keeps whatever values were assigned before the
        /// failure. With it true, the same exception reaches the caller after the finally block has
        /// still run.
        /// </summary>
        private void LoadSettings()
        {
            // Reset so the summary logged in the finally block counts only secrets met during this
            // load, not during earlier ones.
            _unreadableSecretCount = 0;

            try
            {
                var count = 0;
                var settingsFileIsNotLocked = false;
                // The loop leaves as soon as one check finds the file free. Otherwise it stops
                // once count exceeds DefaultLogLimit, so the lock is checked DefaultLogLimit + 1
                // times. If that limit were 3, the waits would be 500, 1000, 1500 and 2000 ms, 5
                // seconds in all, before giving up.
                do
                {
                    if (FileSystem.IsFileLocked(SettingsPath))
                    {
                        _log?.LogWarning("The settings file is already opened by another process… Waiting.");
                        count = count + 1;
                        System.Threading.Thread.Sleep(count * 500);
                    }
                    else
                    {
                        _log?.LogDebug("The settings file is not opened in another process. Opening.");
                        settingsFileIsNotLocked = true;
                    }

                } while (count <= DefaultLogLimit && !settingsFileIsNotLocked);

                // Thrown inside the try so it goes through the same catch: it is logged, and
                // rethrown only in strict mode.
                if (!settingsFileIsNotLocked)
                    throw new IOException("The settings file is already opened by another process.");

                // Emptied before parsing so CVE entries from a previous load are not kept; it
                // stays empty if parsing fails before the CveToImport element is reached.
                CveToImport.Clear();

                // Registry reads are skipped in strict mode, so a strict load reflects only the
                // document's contents.
                if (!_throwOnLoadFailure)
                    ReadRegistryDisabledFeatures();

                // XDocument.Load throws on malformed XML, which lands in the catch below before
                // any element has been applied.
                var xmlDoc = XDocument.Load(SettingsPath);
                // Runs before the elements are applied because it sets the _has publishing flags
                // and, in strict mode, _secretsEncryptedWithForeignKeys, or throws on a malformed
                // verifier before any setting changes.
                ValidateSettingsDocument(xmlDoc);
                ProcessCoreSettingsXml(xmlDoc);
                // Runs after ProcessCoreSettingsXml, so it works on the values just loaded from
                // the document.
                EnsureSyncSchedulesFromLegacy();

                // Applied after the XML, so anything these steps assign is not overwritten by the
                // document's elements.
                if (!_throwOnLoadFailure)
                    ApplyRegistryOverrides();
            }
            catch (Exception ex)
            {
                // Only the message is logged at error level; the full exception with its stack
                // trace goes to the debug log on the next line.
                _log?.LogError("An error occurred while reading an instance from Settings XML file: " + SettingsPath + " : " + ex.Message);
                _log?.LogDebug("Settings load failure detail: " + ex);
                if (_throwOnLoadFailure)
                    throw;
            }
            finally
            {
                // Runs on success and failure alike, so even a failed or rejected load leaves
                // callers with a placeholder tenant and reports any unreadable secrets counted so
                // far.
                EnsureIntuneTenantPlaceholder();
                LogUnreadableSecretSummary();
            }
        }

        // Each registry override is attempted in isolation: the standard user path does not elevate,
        // so these machine/elevated registry locations are routinely inaccessible and must not abort the whole settings load.
        private void ApplyRegistryOverrides()
        {
            // Same isolation as TryRegistryStep, written inline: an exception from any one step is
            // logged at debug level and the following steps still run.
            try { ReadRegistryCloudUriOverride(); } catch (Exception ex) { LogSkippedRegistryStep(nameof(ReadRegistryCloudUriOverride), ex); }
            TryRegistryStep(nameof(ReadRegistryParseMethod), () => ReadRegistryParseMethod());
            TryRegistryStep(nameof(ReadRegistryPublishingHistoryCsvFilePath), () => ReadRegistryPublishingHistoryCsvFilePath());
            TryRegistryStep(nameof(WriteRegistryPublishingHistoryCsvFilePath), () => WriteRegistryPublishingHistoryCsvFilePath());
        }

        /// <summary>
        /// Runs the step and logs any exception it throws instead of propagating it, whatever the
        /// exception's cause.
        /// </summary>
        private void TryRegistryStep(string stepName, Action step)
        {
            try { step(); }
            catch (Exception ex) { LogSkippedRegistryStep(stepName, ex); }
        }

        /// <summary>
        /// Logged at debug level only, since a skipped override is expected for callers without
        /// elevation and is not treated as an error.
        /// </summary>
        private void LogSkippedRegistryStep(string stepName, Exception ex)
        {
            _log?.LogDebug(stepName + " was skipped because the registry was not accessible (the caller is most likely not elevated): " + ex.GetType().Name + ": " + ex.Message);
        }

        /// <summary>
        /// Adds a default Tenant when the list is empty so code reading IntuneTenants finds at
        /// least one entry. Errors are logged rather than escaping the finally blocks that call
        /// this method.
        /// </summary>
        private void EnsureIntuneTenantPlaceholder()
        {
            try
            {
                if (!IntuneTenants.Any())
                {
                    IntuneTenants.Add(new Tenant());
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("Unable to add the placeholder Intune tenant: " + ex.Message);
            }
        }

        /// <summary>
        /// Logs nothing when every secret was readable; otherwise it writes a single warning
        /// carrying the count.
        /// </summary>
        private void LogUnreadableSecretSummary()
        {
            if (_unreadableSecretCount == 0) return;

            _log?.LogWarning($"{_unreadableSecretCount} stored secret(s) could not be decrypted and were loaded as empty. " +
                              "The settings that contain them were kept, so no other configuration was lost, but each affected secret must be re-entered and saved before the feature that uses it can authenticate again.");
        }

        /// <summary>
        /// Same pipeline as LoadSettings, but it reads an open stream, with no lock wait and no
        /// path in the log. The parameter only gates the registry steps and the rethrow here.
        /// ValidateSettingsDocument and ProcessCoreSettingsXml consult the _throwOnLoadFailure
        /// field instead.
        /// </summary>
        private void LoadFromStream(Stream stream, bool throwOnLoadFailure = false)
        {
            // As in LoadSettings, the count is reset so the summary covers this load only.
            _unreadableSecretCount = 0;

            try
            {
                CveToImport.Clear();

                if (!throwOnLoadFailure)
                    ReadRegistryDisabledFeatures();

                // Parsing starts at the stream's current position, so the caller must position it
                // at the start of the document.
                var xmlDoc = XDocument.Load(stream);
                ValidateSettingsDocument(xmlDoc);
                ProcessCoreSettingsXml(xmlDoc);
                EnsureSyncSchedulesFromLegacy();

                if (!throwOnLoadFailure)
                    ApplyRegistryOverrides();
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while reading an instance from Settings XML stream: " + ex.Message);
                _log?.LogDebug("Settings stream load failure detail: " + ex);
                if (throwOnLoadFailure)
                    throw;
            }
            finally
            {
                EnsureIntuneTenantPlaceholder();
                LogUnreadableSecretSummary();
            }
        }
        /// <summary>
        /// Checks the root name before anything else is read. Outside strict mode, a wrong or
        /// missing root simply returns, leaving the verifier and the _has flags with their prior
        /// values. ProcessCoreSettingsXml then still runs on the document.
        /// </summary>
        private void ValidateSettingsDocument(XDocument xmlDoc)
        {
            if (xmlDoc.Root == null || !string.Equals(xmlDoc.Root.Name.LocalName, "RallaTix-Settings", StringComparison.Ordinal))
            {
                if (_throwOnLoadFailure)
                    throw new InvalidDataException("The imported file is not a RallaTix settings document.");

                return;
            }

            // A missing attribute becomes an empty string, which the check below treats as a file
            // written before verification existed.
            _encryptionVerifier = xmlDoc.Root.Attribute(EncryptionVerifierAttributeName)?.Value ?? string.Empty;
            XElement intuneElement = xmlDoc.Root.Element("Intune");
            // Each flag is true when the element appears at root level or inside Intune. For
            // example, an Intune element containing DisableWsusPublishing sets
            // _hasDisableWsusPublishingSetting even when there is no root-level element of that
            // name.
            _hasDisableSccmPublishingSetting = xmlDoc.Root.Element("DisableSccmPublishing") != null || intuneElement?.Element("DisableSccmPublishing") != null;
            _hasDisableWsusPublishingSetting = xmlDoc.Root.Element("DisableWsusPublishing") != null || intuneElement?.Element("DisableWsusPublishing") != null;
            _hasDisableIntunePublishingSetting = xmlDoc.Root.Element("DisableIntunePublishing") != null || intuneElement?.Element("DisableIntunePublishing") != null;

            // Key verification only happens in strict mode with a crypto provider; otherwise the
            // method ends after recording the flags.
            if (!_throwOnLoadFailure || _cryptoProvider == null)
                return;

            if (string.IsNullOrWhiteSpace(_encryptionVerifier))
            {
                _log?.LogDebug("The imported settings file predates encryption-key verification. Encrypted values will use legacy strict decoding validation.");
                return;
            }

            // The stored verifier is decoded and compared with a fresh encryption of
            // EncryptionVerifierPlaintext under this installation's keys. Equality therefore holds
            // only when Encrypt returns the same ciphertext for the same plaintext and key.
            string verifierCiphertext = GetVerifierCiphertext(_encryptionVerifier);
            // A malformed stored verifier throws InvalidDataException here, which LoadSettings
            // rethrows because this path runs only in strict mode.
            byte[] actualVerifierBytes = DecodeVerifierCiphertext(verifierCiphertext);
            byte[] expectedVerifierBytes = DecodeVerifierCiphertext(_cryptoProvider.Encrypt(EncryptionVerifierPlaintext));

            // A mismatch does not fail the load: it only sets _secretsEncryptedWithForeignKeys and
            // warns, so the rest of the document is still applied.
            if (!FixedTimeEquals(actualVerifierBytes, expectedVerifierBytes))
            {
                _secretsEncryptedWithForeignKeys = true;
                _log?.LogWarning("The imported settings file has a valid encryption verifier that does not match this installation's keys. Saved passwords and secrets will be imported as empty and must be re-entered.");
            }
        }

        /// <summary>
        /// Strips the version prefix when present. A string without it is accepted as unversioned
        /// only if it contains no colon; any other value with a colon is taken as an unknown
        /// version and rejected. Base64 text has no colon, so a bare Base64 verifier passes this
        /// step.
        /// </summary>
        private static string GetVerifierCiphertext(string verifier)
        {
            if (verifier.StartsWith(EncryptionVerifierVersionPrefix, StringComparison.Ordinal))
                return verifier.Substring(EncryptionVerifierVersionPrefix.Length);

            if (verifier.Contains(":"))
                throw new InvalidDataException("The imported settings file uses an unsupported encryption verifier version.");

            return verifier;
        }

        /// <summary>
        /// Base64-decodes the text and requires a non-empty length that is a multiple of 16: 32
        /// bytes passes, while 24 or 0 bytes throws. Both kinds of failure surface as
        /// InvalidDataException, so callers handle a single exception type.
        /// </summary>
        private static byte[] DecodeVerifierCiphertext(string verifierCiphertext)
        {
            byte[] bytes;
            try
            {
                bytes = Convert.FromBase64String(verifierCiphertext);
            }
            catch (FormatException ex)
            {
                throw new InvalidDataException("The imported settings file has a malformed encryption verifier.", ex);
            }

            if (bytes.Length == 0 || bytes.Length % 16 != 0)
                throw new InvalidDataException("The imported settings file has a malformed encryption verifier.");

            return bytes;
        }

        /// <summary>
        /// Compares every byte without stopping at the first difference, so the time taken depends
        /// on the lengths rather than on where the arrays differ. A length mismatch is folded in by
        /// XOR: lengths 16 and 32 give 16 ^ 32 = 48, which is non-zero, so the result is false even
        /// when the shorter array matches the start of the longer one.
        /// </summary>
        private static bool FixedTimeEquals(byte[] left, byte[] right)
        {
            int difference = left.Length ^ right.Length;
            int count = Math.Min(left.Length, right.Length);
            for (int index = 0; index < count; index++)
            {
                difference |= left[index] ^ right[index];
            }

            return difference == 0;
        }

        /// <summary>
        /// Applies each recognised element of a version 1.0 document in the fixed order below. A
        /// root without a version attribute is skipped silently and keeps all current values; any
        /// other version only logs a warning. Each SettingShouldProcess call takes the shared
        /// settingElement by ref, and the block after it reads settingElement, so each block must
        /// finish with it before the next call.
        /// </summary>
        private void ProcessCoreSettingsXml(XDocument xmlDoc)
        {
            if (xmlDoc.Root.Attribute("version") != null)
            {
                var version = xmlDoc.Root.Attribute("version").Value;
                if (version == "1.0")
                {
                    // Both Intune and IntuneTenants clear the tenant list. When a document has
                    // both, the tenants added by SetIntuneOptions are discarded and only those
                    // from IntuneTenants remain.
                    if (SettingShouldProcess(ref settingElement, "Intune", xmlDoc.Root))
                    {
                        IntuneTenants.Clear();// Must clear prior to adding new tenants
                        SetIntuneOptions(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "IntuneTenants", xmlDoc.Root))
                    {
                        IntuneTenants.Clear();// Must clear prior to adding new tenants
                        SetIntuneTenants(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "Schedule", xmlDoc.Root))
                    {
                        SetScheduleFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SyncSchedules", xmlDoc.Root))
                    {
                        SetSyncSchedulesFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SyncReport", xmlDoc.Root))
                    {
                        SetSyncReportFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "EnableWsusUpdates", xmlDoc.Root))
                    {
                        SetEnableWsusUpdates(settingElement);
                    }
                    // Each collection is cleared only when its element exists, so a document
                    // without SearchPatterns keeps the applications already in memory.
                    if (SettingShouldProcess(ref settingElement, "SearchPatterns", xmlDoc.Root))
                    {
                        UpdatableApplications.Clear();// Must clear prior to adding new applications
                        SetUpdatableApplicationsFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CustomSearchPatterns", xmlDoc.Root))
                    {
                        CustomUpdatableApplications.Clear();// Must clear prior to adding new applications
                        SetCustomUpdatableApplicationsFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "UseTrialCatalog", xmlDoc.Root))
                    {
                        SetTrialCatalogFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CatalogURL", xmlDoc.Root))
                    {
                        SetCatalogUrlFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "TimestampServerUrl", xmlDoc.Root))
                    {
                        SetTimestampServer(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "LogMaxSize", xmlDoc.Root))
                    {
                        SetLogMaxSize(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "LogMaxCount", xmlDoc.Root))
                    {
                        SetLogMaxCount(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "Proxy", xmlDoc.Root))
                    {
                        SetProxy(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "Smtp", xmlDoc.Root))
                    {
                        SetSmtp(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CompanyLogoImagePath", xmlDoc.Root))
                    {
                        SetCompanyLogoImagePath(settingElement); //Supply this value before the LogoOverride value
                    }
                    if (SettingShouldProcess(ref settingElement, "OrganizationName", xmlDoc.Root))
                    {
                        SetOrganizationName(settingElement); //Supply this value before a CompanyName being set in the SetLogoOverride
                    }
                    if (SettingShouldProcess(ref settingElement, "ShowUpdates", xmlDoc.Root))
                    {
                        SetWsusStandaloneOptions(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "ConfigMgrSUPSync", xmlDoc.Root))
                    {
                        SetConfigMgrSUPSyncOption(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "EnableSyncPriority", xmlDoc.Root))
                    {
                        SetEnableSyncPriorityOption(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SyncPriorityMinimumSeverity", xmlDoc.Root))
                    {
                        SetSyncPriorityMinimumSeverityOption(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SyncPriorityMinimumCveCount", xmlDoc.Root))
                    {
                        SetSyncPriorityMinimumCveCountOption(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "LocalContentRepository", xmlDoc.Root))
                    {
                        SetLocalContentRepository(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "AdditionalContentRepository", xmlDoc.Root))
                    {
                        SetAdditionalContentRepository(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "UseLocalContentRepositoryFirst", xmlDoc.Root))
                    {
                        SetUseLocalContentRepositoryFirst(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "LocalSdp", xmlDoc.Root))
                    {
                        SetLocalSdp(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CustomSupportedProducts", xmlDoc.Root))
                    {
                        SetCustomSupportedProducts(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "DeleteLocalContentFile", xmlDoc.Root))
                    {
                        SetDeleteLocalContentFile(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "DisableSelfUpdate", xmlDoc.Root))
                    {
                        SetDisableSelfUpdate(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "Packages", xmlDoc.Root))
                    {
                        // Clear the existing default ones so we don't end up with 2 copies of a given package
                        InstallableApplications.Clear();
                        SetInstallableApplicationsFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CustomPackages", xmlDoc.Root))
                    {
                        CustomInstallableApplications.Clear();// Must clear prior to adding new Custom packages
                        SetCustomInstallableApplicationsFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "WinGetPackages", xmlDoc.Root))
                    {
                        WinGetInstallableApplications.Clear();
                        SetWinGetInstallableApplicationsFromXml(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "AllowPackageCreation", xmlDoc.Root))
                    {
                        SetAllowPackageCreation(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "MoveApplications", xmlDoc.Root))
                    {
                        SetMoveApplications(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "PackageSourceFolder", xmlDoc.Root))
                    {
                        SetPackageSourceFolder(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SignDetectionScripts", xmlDoc.Root))
                    {
                        SetSignDetectionScripts(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "ConfigMgrCodeSigningCertificate", xmlDoc.Root))
                    {
                        // The thumbprint is the element text. The store name changes only when a
                        // StoreName attribute is present; otherwise the earlier value stays.
                        ConfigMgrCodeSigningCertificateThumbprint = settingElement.Value;
                        if (settingElement.Attribute("StoreName") != null)
                        {
                            ConfigMgrCodeSigningCertificateStoreName = settingElement.Attribute("StoreName").Value;
                        }
                    }
                    if (SettingShouldProcess(ref settingElement, "AllowAppTaskSequence", xmlDoc.Root))
                    {
                        SetAllowAppTaskSequence(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "AllowDPFromSiteDefaultBoundary", xmlDoc.Root))
                    {
                        SetAllowDPFromSiteDefaultBoundary(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "RemoveAdminCategoriesFromRetainedApps", xmlDoc.Root))
                    {
                        SetRemoveAdminCategoriesFromRetainedApps(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "RemoveAppVersion", xmlDoc.Root))
                    {
                        SetRemoveAppVersion(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SmsCredential", xmlDoc.Root))
                    {
                        SetSmsCredential(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "PackageUpdateOption", xmlDoc.Root))
                    {
                        SetPackageUpdateOption(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "DistributionPointGroups", xmlDoc.Root))
                    {
                        SetDpGroupList(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "AllowPreviewBuilds", xmlDoc.Root))
                    {
                        SetAllowPreviewBuilds(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "ScanSccm", xmlDoc.Root))
                    {
                        SetScanSccm(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "SettingsBackupLocation", xmlDoc.Root))
                    {
                        SetSettingsBackupLocation(settingElement);
                    }
                    //Backward compatibility
                    if (SettingShouldProcess(ref settingElement, "TemporaryFolderLocation", xmlDoc.Root))
                    {
                        SetTemporaryFolderLocation(settingElement);
                    }
                    //Backward compatibility
                    if (SettingShouldProcess(ref settingElement, "DisableSccmPublishing", xmlDoc.Root))
                    {
                        // Convert.ToBoolean accepts only true or false in any letter case. Any
                        // other text throws FormatException, which skips every later element and
                        // is handled by the load's catch.
                        DisableSccmFeature = Convert.ToBoolean(settingElement.Value);
                    }
                    if (SettingShouldProcess(ref settingElement, "DisableWsusPublishing", xmlDoc.Root))
                    {
                        DisableWsusFeature = Convert.ToBoolean(settingElement.Value);
                    }
                    if (SettingShouldProcess(ref settingElement, "DisableIntunePublishing", xmlDoc.Root))
                    {
                        DisableIntuneFeature = Convert.ToBoolean(settingElement.Value);
                    }
                    if (SettingShouldProcess(ref settingElement, "CveFilePath", xmlDoc.Root))
                    {
                        SetCveFilePath(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CsvFileLocation", xmlDoc.Root))
                    {
                        SetCsvFileLocation(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "CveToImport", xmlDoc.Root))
                    {
                        SetCveToImport(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "UnknownCVEs", xmlDoc.Root))
                    {
                        SetUnknownCVEs(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "DefaultOptions", xmlDoc.Root))
                    {
                        SetDefaultOptions(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "RepublishedUpdatesAppendDatetime", xmlDoc.Root))
                    {
                        SetRepublishedUpdatesAppendDatetime(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "WsusPublishingConcurrency", xmlDoc.Root))
                    {
                        SetWsusPublishingConcurrency(settingElement);
                    }


                    if (SettingShouldProcess(ref settingElement, "EnableAutomaticCleanup", xmlDoc.Root))
                    {
                        SetAutomaticCleanup(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "ScriptrunnerLogRetentionDays", xmlDoc.Root))
                    {
                        SetScriptrunnerLogRetentionDays(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "ScriptrunnerMsiMaxRuntime", xmlDoc.Root))
                    {
                        SetScriptrunnerMsiMaxRuntime(settingElement);
                    }
                    if (SettingShouldProcess(ref settingElement, "IsScriptrunnerMsiMaxRuntimeEnabled", xmlDoc.Root))
                    {
                        SetIsScriptrunnerMsiMaxRuntimeEnabled(settingElement);
                    }

                    // Stored as the raw element text, with no decoding or validation at this
                    // point.
                    if (SettingShouldProcess(ref settingElement, "EncryptionKey", xmlDoc.Root))
                    {
                        EncryptionKey = settingElement.Value;
                    }
                    if (SettingShouldProcess(ref settingElement, "InitializationVector", xmlDoc.Root))
                    {
                        InitializationVector = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "Teams", xmlDoc.Root))
                    {
                        SetMSTeams(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "Notifications", xmlDoc.Root))
                    {
                        SetNotifications(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "CatalogApiBaseUrl", xmlDoc.Root))
                    {
                        CatalogApiBaseUrl = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "GeoApiBaseUrl", xmlDoc.Root))
                    {
                        GeoApiBaseUrl = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "SettingsApiBaseUrl", xmlDoc.Root))
                    {
                        SettingsApiBaseUrl = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "StorageApiBaseUrl", xmlDoc.Root))
                    {
                        StorageApiBaseUrl = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "StorageUploadApiBaseUrl", xmlDoc.Root))
                    {
                        StorageUploadApiBaseUrl = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "UsersApiBaseUrl", xmlDoc.Root))
                    {
                        UsersApiBaseUrl = settingElement.Value;
                    }

                    if (SettingShouldProcess(ref settingElement, "MigrationApiBaseUrl", xmlDoc.Root))
                    {
                        MigrationApiBaseUrl = settingElement.Value;
                    }

                    // Unlike most settings, an absent element resets PublicKey1 and PublicKey2 to
                    // empty rather than keeping the previous value. Both must be read before
                    // CustomerId and ConnectionName, which depend on them.
                    if (SettingShouldProcess(ref settingElement, "PK1", xmlDoc.Root))
                    {
                        PublicKey1 = settingElement.Value;
                    } else
                    {
                        PublicKey1 = string.Empty;
                    }

                    if (SettingShouldProcess(ref settingElement, "PK2", xmlDoc.Root))
                    {
                        PublicKey2 = settingElement.Value;
                    } else
                    {
                        PublicKey2 = string.Empty;
                    }

                    if (SettingShouldProcess(ref settingElement, "MigrationStatus", xmlDoc.Root))
                    {
                        MigrationEnabled = Convert.ToBoolean(settingElement.Value);
                    }

                    if (SettingShouldProcess(ref settingElement, "CloudConnectionAutoCleared", xmlDoc.Root))
                    {
                        CloudConnectionAutoCleared = Convert.ToBoolean(settingElement.Value);
                    }

                    // CustomerId survives only when its element exists and both keys are
                    // non-blank. For example, with PK1 present and PK2 missing, PublicKey2 is
                    // empty, so CustomerId is cleared even though its element is in the file.
                    if (SettingShouldProcess(ref settingElement, "CustomerId", xmlDoc.Root) && !string.IsNullOrWhiteSpace(PublicKey1) && !string.IsNullOrWhiteSpace(PublicKey2))
                    {
                        CustomerId = settingElement.Value;
                    } else
                    {
                        // Explicitly clear the customer ID if migration has previously been enabled but is no longer enabled
                        CustomerId = string.Empty;
                    }

                    if (SettingShouldProcess(ref settingElement, "ConnectionName", xmlDoc.Root) && !string.IsNullOrWhiteSpace(PublicKey1) && !string.IsNullOrWhiteSpace(PublicKey2))
                    {
                        ConnectionName = settingElement.Value;
                    } else
                    {
                        // Explicitly clear the Cloud connection name if migration has previously been enabled but is no longer enabled
                        ConnectionName = string.Empty;
                    }

                    // Post load maintenance may fail for standard users and must not abort the entire settings load.
                    if (!_throwOnLoadFailure)
                    {
                        // Save writes to SettingsPath even when the document came from a stream,
                        // and it takes the save lock and the backup path like any other save.
                        try
                        {
                            RestoreIntuneAdr();
                            // The three flags mark values changed during loading. They are reset
                            // only after Save returns, so if Save throws they stay set.
                            if (ProductSplitted || _timestampServerUrlRestored || _intuneAdrRestored)
                            {
                                Save();
                                ProductSplitted = false;
                                _timestampServerUrlRestored = false;
                                _intuneAdrRestored = false;
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogDebug("Post load settings maintenance was skipped because it failed (the caller is most likely not elevated): " + ex.GetType().Name + ": " + ex.Message);
                        }
                    }
                }
                else
                {
                    // Nothing is applied, so the instance keeps its defaults or previous values.
                    _log?.LogWarning("The version of the Settings file is not supported (default settings will be used): " + version);
                }
            }
        }

        public void Save()
        {
            Save(SettingsPath);
        }

        /// <summary>
        /// Serialises saves through _settingSaveLocker. The snapshot is taken before SaveTo, so the
        /// backup holds the files as they were before this write. A failure while staging is logged
        /// and the save goes ahead without a backup, while exceptions from SaveTo itself reach the
        /// caller.
        /// </summary>
        public void Save(string filename)
        {
            lock (_settingSaveLocker)
            {
                string installRoot = null;
                string backupStagingFolder = null;
                List<string> backupSourceFiles = null;

                try
                {
                    if (ShouldCreateBackup(out installRoot))
                    {
                        backupSourceFiles = StagePreSaveSnapshot(installRoot, out backupStagingFolder);
                    }
                }
                catch (Exception ex)
                {
                    _log?.LogException("while staging a pre-save settings backup", ex);
                    backupStagingFolder = null;
                    backupSourceFiles = null;
                }

                SaveTo(filename);

                // A background backup is queued only when staging copied at least one file into a
                // staging folder.
                if (backupSourceFiles != null && backupSourceFiles.Any() && !string.IsNullOrEmpty(backupStagingFolder))
                {
                    QueueBackgroundBackup(installRoot, backupStagingFolder, backupSourceFiles, SettingsBackupFolder);
                }
            }
        }

        /// <summary>
        /// Returns true when a backup is due. No install root in the registry means no backup, and
        /// a minimum interval of 0 turns throttling off. Otherwise the newest Settings*.cab under
        /// the install Backup folder decides: with a 300-second interval, a CAB written 120 seconds
        /// ago gives false, and one written 300 or more seconds ago gives true.
        /// </summary>
        private bool ShouldCreateBackup(out string installRoot)
        {
            // The cast requires _velverenRegistryProvider to be a VelverenRegistry; any other type
            // throws InvalidCastException, which Save's staging catch turns into a save without a
            // backup.
            installRoot = ((VelverenRegistry)_velverenRegistryProvider).GetRegistryValue("Path");
            if (string.IsNullOrEmpty(installRoot))
            {
                installRoot = null;
                return false;
            }

            var minInterval = GetBackupMinIntervalSeconds();
            if (minInterval <= 0)
                return true;

            try
            {
                var backupDir = new DirectoryInfo(Path.Combine(installRoot, "Backup"));
                if (!backupDir.Exists)
                    return true;

                var newest = DateTime.MinValue;
                foreach (var f in backupDir.GetFiles("Settings*.cab"))
                {
                    if (f.LastWriteTimeUtc > newest)
                        newest = f.LastWriteTimeUtc;
                }

                // No matching archive means there is no previous backup, so one is due.
                if (newest == DateTime.MinValue)
                    return true;

                return (DateTime.UtcNow - newest).TotalSeconds >= minInterval;
            }
            catch (Exception ex)
            {
                // An error while reading the folder leads to making a backup rather than skipping
                // it.
                _log?.LogException("while evaluating the settings backup throttle", ex);
                return true;
            }
        }

        /// <summary>
        /// A missing value falls back to the default passed as a string, and unparsable or negative
        /// text also yields the default. For example, "-5" and "abc" give the default, while "0"
        /// gives 0, which turns throttling off.
        /// </summary>
        private int GetBackupMinIntervalSeconds()
        {
            var raw = ((VelverenRegistry)_velverenRegistryProvider).GetRegistryValueOrDefault(
                "SettingsBackupMinIntervalSeconds",
                DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS.ToString(CultureInfo.InvariantCulture));
            if (!int.TryParse(raw, out var parsed) || parsed < 0)
                return DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS;
            return parsed;
        }

        /// <summary>
        /// Copies each existing file from GetSettingsFileSet into a new, uniquely named temp
        /// folder, keeping the relative subfolders. Missing sources are skipped. If nothing was
        /// copied, the folder is deleted and null is returned; stagingFolder is non-null only when
        /// files were staged, and the list holds just the files actually copied.
        /// </summary>
        private List<string> StagePreSaveSnapshot(string installRoot, out string stagingFolder)
        {
            stagingFolder = null;
            var files = GetSettingsFileSet();
            if (files == null || !files.Any())
                return null;

            // The GUID in the name keeps concurrent or overlapping saves from sharing a staging
            // folder.
            var workingFolder = Path.Combine(Path.GetTempPath(), "VelverenSettingsBackup_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(workingFolder);

            var staged = new List<string>();
            foreach (var relative in files)
            {
                var source = Path.Combine(installRoot, relative);
                if (!File.Exists(source))
                    continue;
                var dest = Path.Combine(workingFolder, relative);
                Directory.CreateDirectory(Path.GetDirectoryName(dest));
                File.Copy(source, dest, true);
                staged.Add(relative);
            }

            if (!staged.Any())
            {
                TryDeleteDirectory(workingFolder);
                return null;
            }

            stagingFolder = workingFolder;
            return staged;
        }

        /// <summary>
        /// Fire-and-forget: the caller does not wait, and failures are only logged.
        /// _backupSemaphore bounds how many archive builds run at once, so backups from rapid saves
        /// wait their turn instead of overlapping beyond that bound.
        /// </summary>
        private void QueueBackgroundBackup(string installRoot, string stagingFolder, List<string> stagedRelativeFiles, string settingsBackupFolder)
        {
            _ = Task.Run(async () =>
            {
                // Awaited outside the try, so the Release in finally runs only after the wait has
                // succeeded.
                await _backupSemaphore.WaitAsync().ConfigureAwait(false);
                try
                {
                    var manager = new SettingsBackupManager();
                    var fileInfo = manager.BackupSettingsToCAB(
                        stagedRelativeFiles,
                        "Settings",
                        installRoot,
                        50,
                        31,
                        DefaultLogLimit,
                        1,
                        1,
                        stagingFolder);

                    // The extra copy to SettingsBackupFolder is made only when a folder is
                    // configured and the archive exists, and it is always written under the name
                    // Settings.cab.
                    if (!string.IsNullOrEmpty(settingsBackupFolder) && fileInfo != null && fileInfo.Exists)
                    {
                        CopySettings(fileInfo.FullName, Path.Combine(settingsBackupFolder, "Settings.cab"));
                    }
                }
                catch (Exception ex)
                {
                    _log?.LogException("while creating the settings backup in the background", ex);
                }
                finally
                {
                    // The staging folder is removed whether or not the archive was built, so temp
                    // folders do not accumulate across saves.
                    TryDeleteDirectory(stagingFolder);
                    _backupSemaphore.Release();
                }
            });
        }
    }
}
