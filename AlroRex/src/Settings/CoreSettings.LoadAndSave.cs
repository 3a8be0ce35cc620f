/*
 * Loads the core settings from an XML file or stream and writes them back, with a throttled backup
 * taken around each save. Both load paths reset the unreadable-secret counter and clear
 * CveToImport, optionally read registry feature switches, validate the document, apply each known
 * element through its setter, derive sync schedules from legacy values, and finally apply registry
 * overrides. A throw-on-failure flag turns the registry phases off and makes errors reach the
 * caller instead of being swallowed. Whatever happens, a placeholder Intune tenant is ensured and
 * a summary of undecryptable secrets is logged. Save runs under a lock: it decides whether a
 * backup is due, copies the current files into a temporary staging folder before overwriting them,
 * writes the settings, and then hands the staged copy or a delayed backup to background work.
 */
using CylaTra;
using AlroRex.Settings.Interfaces;
using TordeNia.Intune;
using evlaDex.Shared.Models;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;


namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>, ISettings, ISupportedProductsSettings
    {
        #region SettingsBackupMethodes

        /// <summary>
        /// Reads SettingsPath into this instance. With _throwOnLoadFailure false, any failure is
        /// logged and swallowed, leaving the instance holding whatever was applied before the
        /// error. With it true, the exception reaches the caller after the finally block has still
        /// run.
        /// </summary>
        private void LoadSettings()
        {
            // Reset so the summary logged in the finally block counts only secrets met during this
            // load.
            _unreadableSecretCount = 0;
            try
            {
                //Check if file is used by another process and wait until available
                int iLogLimit = 0;
                // Becomes true once a check finds the file free, which ends the loop and lets
                // loading go on.
                bool fileLocked = false;
                // Each locked check sleeps longer: attempt n waits n × 500 ms. With
                // DefaultLogLimit at 2, three locked checks sleep 500, 1000 and 1500 ms, iLogLimit
                // reaches 3, the condition fails, and the IOException below is thrown after about
                // 3 seconds in total.
                do
                {
                    if (FileSystem.IsFileLocked(SettingsPath))
                    {
                        _log?.LogWarning("The settings file is already opened by another process… Waiting.");
                        iLogLimit += 1;
                        Thread.Sleep(iLogLimit * 500);
                    }
                    else
                    {
                        _log?.LogDebug("The settings file is not opened in another process. Opening.");
                        fileLocked = true;
                    }
                }
                while (iLogLimit <= DefaultLogLimit && !fileLocked);

                //if file is still in use after the wait period, cancel
                if (!fileLocked)
                {
                    // Caught by the handler below like any other failure, so it only reaches the
                    // caller when _throwOnLoadFailure is true.
                    throw new IOException("The settings file is already opened by another process.");
                }
                // CveToImport starts empty for this load, so earlier entries come back only if the
                // document supplies them again.
                CveToImport.Clear();

                // Both registry phases run only in lenient mode; with _throwOnLoadFailure set, the
                // settings come from the document alone.
                if (!_throwOnLoadFailure)
                {
                    // Registry switches are read before the document is parsed, and
                    // ApplyRegistryOverrides runs after it, so anything those later steps set is
                    // applied last.
                    ReadRegistryDisabledFeatures();
                }

                // Malformed XML makes XDocument.Load throw, and that exception goes to the handler
                // below like any other.
                var xmlDoc = XDocument.Load(SettingsPath);
                // Validation comes first so the encryption verifier and the feature-switch
                // presence flags are known before ProcessCoreSettingsXml applies the elements.
                ValidateSettingsDocument(xmlDoc);
                ProcessCoreSettingsXml(xmlDoc);
                // Runs after the elements are applied, so legacy schedule values from this
                // document are already in place.
                EnsureSyncSchedulesFromLegacy();
                if (!_throwOnLoadFailure)
                {
                    ApplyRegistryOverrides();
                }
            }
            catch (Exception ex)
            {
                // Only the message goes to the error log; the full exception with its stack trace
                // is kept at debug level.
                _log?.LogError("An error occurred while reading an instance from Settings XML file: " + SettingsPath + " : " + ex.Message);
                _log?.LogDebug("Settings load failure detail: " + ex);

                if (_throwOnLoadFailure)
                {
                    // A bare throw keeps the original stack trace for the caller.
                    throw;
                }
            }
            finally
            {
                // Runs on success, on a swallowed error and on a rethrow alike, so loading ends
                // with at least one Intune tenant unless adding it fails.
                EnsureIntuneTenantPlaceholder();
                LogUnreadableSecretSummary();
            }
        }

        /// <summary>
        /// Applies registry-held values after the XML. Each step is isolated by TryRegistryStep, so
        /// a registry that cannot be read or written costs only that one step.
        /// </summary>
        private void ApplyRegistryOverrides()
        {
            //  ***** Check Parse Method ***********************************
            TryRegistryStep(nameof(ReadRegistryParseMethod), ReadRegistryParseMethod);

            //  ***** Get Registry Publishing History  ***********************************
            TryRegistryStep(nameof(ReadRegistryPublishingHistoryCsvFilePath), ReadRegistryPublishingHistoryCsvFilePath);

            //  ***** Save Registry Publishing History  ***********************************
            if (!String.IsNullOrWhiteSpace(this.SettingsPath))
            {
                // Writing back is only attempted when there is a settings path to record.
                TryRegistryStep(nameof(WriteRegistryPublishingHistoryCsvFilePath), WriteRegistryPublishingHistoryCsvFilePath);
            }
        }

        // A failing step is logged and skipped so that the remaining steps still run.
        private void TryRegistryStep(string stepName, Action step)
        {
            try
            {
                step();
            }
            catch (Exception ex)
            {
                // The step name comes from nameof at the call site, so the debug entry names the
                // method that failed.
                LogSkippedRegistryStep(stepName, ex);
            }
        }

        /// <summary>
        /// Does nothing without a logger. A skipped step is reported at debug level only, not as an
        /// error.
        /// </summary>
        private void LogSkippedRegistryStep(string stepName, Exception ex)
        {
            if (_log == null)
            {
                return;
            }

            _log.LogDebug(stepName + " was skipped because the registry was not accessible (the caller is most likely not elevated): " + ex.GetType().Name + ": " + ex.Message);
        }

        private void EnsureIntuneTenantPlaceholder()
        {
            try
            {
                // An empty list gets one new Tenant. A null IntuneTenants, or a failure in Add,
                // throws and is logged by the handler below.
                if (IntuneTenants.Any() == false)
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
    /// Logs nothing when no secret failed. With _unreadableSecretCount at 2, the warning begins "2
    /// stored secret(s) could not be decrypted and were loaded as empty."
    /// </summary>
    private void LogUnreadableSecretSummary()
    {
        if (_unreadableSecretCount == 0)
        {
            return;
        }

        _log?.LogWarning(
            string.Format("{0} stored secret(s) could not be decrypted and were loaded as empty. ", _unreadableSecretCount) +
            "The settings that contain them were kept, so no other configuration was lost, but each affected secret must be re-entered and saved before the feature that uses it can authenticate again.");
    }

        // ********************************************************************
        //  ***** Read Settings ***********************************
        // ********************************************************************
        private void LoadFromStream(Stream stream, bool throwOnLoadFailure = false)
        {
            // Same sequence as LoadSettings, without the file-lock wait. Here the
            // throwOnLoadFailure parameter decides the registry phases and whether the error is
            // rethrown. ValidateSettingsDocument and the post-load maintenance in
            // ProcessCoreSettingsXml read the _throwOnLoadFailure field instead.
            _unreadableSecretCount = 0;
            try
            {
                CveToImport.Clear();

                if (!throwOnLoadFailure)
                {
                    ReadRegistryDisabledFeatures();
                }

                // XDocument.Load reads from the stream's current position and does not dispose the
                // stream; the caller keeps ownership of it.
                var xmlDoc = XDocument.Load(stream);
                ValidateSettingsDocument(xmlDoc);
                ProcessCoreSettingsXml(xmlDoc);
                EnsureSyncSchedulesFromLegacy();
                if (!throwOnLoadFailure)
                {
                    ApplyRegistryOverrides();
                }
            }
            catch (Exception ex)
            {
                // There is no path to report here, so only the exception message is included.
                _log?.LogError("An error occurred while reading an instance from Settings XML stream: " + ex.Message);
                _log?.LogDebug("Settings stream load failure detail: " + ex);

                if (throwOnLoadFailure)
                {
                    throw;
                }
            }
            finally
            {
                // As in LoadSettings, these run even when the exception is rethrown.
                EnsureIntuneTenantPlaceholder();
                LogUnreadableSecretSummary();
            }
        }

        /// <summary>
        /// Checks that the root element is the expected settings root and records what later code
        /// needs: the verifier string, and whether each Disable…Publishing switch appears at the
        /// root or under the Intune element. A wrong root throws only when _throwOnLoadFailure is
        /// set. Otherwise the method returns early, those fields keep their previous values, and
        /// loading goes on.
        /// </summary>
        private void ValidateSettingsDocument(XDocument xmlDoc)
        {
            if (xmlDoc.Root == null || !string.Equals(xmlDoc.Root.Name.LocalName, "RallaTix-Settings", StringComparison.Ordinal))
            {
                if (_throwOnLoadFailure)
                {
                    throw new InvalidDataException("The imported file is not a RallaTix settings document.");
                }

                return;
            }

            // A missing attribute becomes an empty string, which the check below treats as an
            // unverified file rather than an error.
            _encryptionVerifier = xmlDoc.Root.Attribute(EncryptionVerifierAttributeName)?.Value ?? string.Empty;
            var intuneElement = xmlDoc.Root.Element("Intune");
            // These flags record presence only; the values themselves are applied in
            // ProcessCoreSettingsXml.
            _hasDisableSccmPublishingSetting = xmlDoc.Root.Element("DisableSccmPublishing") != null
                || intuneElement?.Element("DisableSccmPublishing") != null;
            _hasDisableWsusPublishingSetting = xmlDoc.Root.Element("DisableWsusPublishing") != null
                || intuneElement?.Element("DisableWsusPublishing") != null;
            _hasDisableIntunePublishingSetting = xmlDoc.Root.Element("DisableIntunePublishing") != null
                || intuneElement?.Element("DisableIntunePublishing") != null;

            // Key verification is done only for strict loads that have a crypto provider; lenient
            // loads stop here.
            if (!_throwOnLoadFailure || _cryptoProvider == null)
            {
                return;
            }

            // An empty verifier is accepted, and _secretsEncryptedWithForeignKeys is left
            // untouched.
            if (string.IsNullOrWhiteSpace(_encryptionVerifier))
            {
                _log?.LogDebug("The imported settings file predates encryption-key verification. Encrypted values will use legacy strict decoding validation.");
                return;
            }

            // Encrypting the same fixed plaintext with this installation's provider and comparing
            // ciphertext bytes can only match when that provider gives the same output for the
            // same input and the file was written with the same keys. A malformed verifier throws
            // InvalidDataException out of this method, and the strict load rethrows it.
            var verifierCiphertext = GetVerifierCiphertext(_encryptionVerifier);
            var importedVerifierBytes = DecodeVerifierCiphertext(verifierCiphertext);
            var expectedVerifierBytes = DecodeVerifierCiphertext(_cryptoProvider.Encrypt(EncryptionVerifierPlaintext));

            // On a match nothing is set, so the flag keeps its prior value.
            if (!FixedTimeEquals(importedVerifierBytes, expectedVerifierBytes))
            {
                _secretsEncryptedWithForeignKeys = true;
                _log?.LogWarning("The imported settings file has a valid encryption verifier that does not match this installation's keys. Saved passwords and secrets will be imported as empty and must be re-entered.");
            }
        }

        /// <summary>
        /// Separates the version prefix from the ciphertext. A value starting with
        /// EncryptionVerifierVersionPrefix has the prefix cut off. A value without that prefix but
        /// containing a colon is rejected as an unknown version. A value with no colon is returned
        /// unchanged as bare ciphertext.
        /// </summary>
        private static string GetVerifierCiphertext(string verifier)
        {
            if (verifier.StartsWith(EncryptionVerifierVersionPrefix, StringComparison.Ordinal))
            {
                return verifier.Substring(EncryptionVerifierVersionPrefix.Length);
            }

            if (verifier.Contains(":"))
            {
                throw new InvalidDataException("The imported settings file uses an unsupported encryption verifier version.");
            }

            return verifier;
        }

        /// <summary>
        /// Base64-decodes the ciphertext and requires a non-empty length that is a multiple of 16
        /// bytes. For example, 32 bytes pass, while 0 or 20 bytes raise InvalidDataException. Text
        /// that is not valid Base64 also raises it, with the format error kept as the inner
        /// exception.
        /// </summary>
        private static byte[] DecodeVerifierCiphertext(string verifierCiphertext)
        {
            byte[] decoded;
            try
            {
                decoded = Convert.FromBase64String(verifierCiphertext);
            }
            catch (FormatException ex)
            {
                throw new InvalidDataException("The imported settings file has a malformed encryption verifier.", ex);
            }

            if (decoded.Length == 0 || decoded.Length % 16 != 0)
            {
                throw new InvalidDataException("The imported settings file has a malformed encryption verifier.");
            }

            return decoded;
        }

        /// <summary>
        /// Compares without stopping at the first difference, so the time taken depends only on the
        /// shorter length, not on where the bytes differ. The lengths are folded in by XOR first:
        /// 16 and 32 give 16 ^ 32 = 48, so unequal lengths always return false even when the common
        /// prefix matches.
        /// </summary>
        private static bool FixedTimeEquals(byte[] left, byte[] right)
        {
            var difference = left.Length ^ right.Length;
            for (int i = 0, count = Math.Min(left.Length, right.Length); i < count; i++)
            {
                difference |= left[i] ^ right[i];
            }

            return difference == 0;
        }

        /// <summary>
        /// Applies each known element of a version "1.0" document to this instance. A root without
        /// a version attribute is skipped silently, and any other version only logs a warning. Each
        /// SettingShouldProcess call receives the settingElement field by ref, and its branch reads
        /// that field right after the call returns true. Absent elements leave their setting
        /// unchanged, except PK1, PK2, CustomerId and ConnectionName, which are reset to empty.
        /// </summary>
        private void ProcessCoreSettingsXml(XDocument xmlDoc)
        {
            if (xmlDoc.Root.Attribute("version") != null)
            {
                var fileVersion = xmlDoc.Root.Attribute("version").Value;
                if (fileVersion == "1.0")
                {
                    // Both the "Intune" and "IntuneTenants" branches clear IntuneTenants. When
                    // both elements exist, the second Clear discards whatever the first branch
                    // added, so the IntuneTenants element decides the list.
                    if (SettingShouldProcess(ref settingElement, "Intune", xmlDoc.Root))
                    {
                        IntuneTenants.Clear();
                        SetIntuneOptions(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "IntuneTenants", xmlDoc.Root))
                    {
                        IntuneTenants.Clear();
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

                    if (SettingShouldProcess(ref settingElement, "SearchPatterns", xmlDoc.Root))
                    {
                        // Clearing happens only inside the branch, so a document without
                        // SearchPatterns keeps the current list instead of emptying it. The same
                        // holds for the other collections cleared below.
                        UpdatableApplications.Clear();
                        SetUpdatableApplicationsFromXml(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "CustomSearchPatterns", xmlDoc.Root))
                    {
                        CustomUpdatableApplications.Clear();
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

                    if (SettingShouldProcess(ref settingElement, "MinimumSeverity", xmlDoc.Root))
                    {
                        // An unknown name keeps the previous value.
                        if (Enum.TryParse(settingElement.Value, out VellaRix.Logger.Severity severity)) MinimumSeverity = severity;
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
                        SetCompanyLogoImagePath(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "OrganizationName", xmlDoc.Root))
                    {
                        SetOrganizationName(settingElement);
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
                        InstallableApplications.Clear();
                        SetInstallableApplicationsFromXml(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "CustomPackages", xmlDoc.Root))
                    {
                        CustomInstallableApplications.Clear();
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
                        // The thumbprint is always replaced, but the store name only when the
                        // attribute is present; otherwise the previous store name stays.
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
                        this.SetDpGroupList(settingElement);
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

                    if (SettingShouldProcess(ref settingElement, "TemporaryFolderLocation", xmlDoc.Root))
                    {
                        SetTemporaryFolderLocation(settingElement);
                    }

                    if (SettingShouldProcess(ref settingElement, "DisableSccmPublishing", xmlDoc.Root))
                    {
                        // Convert.ToBoolean accepts "true" or "false" in any letter case. Any
                        // other text throws FormatException, which ends processing here so that no
                        // later element is applied, and the load handler then logs or rethrows it.
                        // The same applies to every Convert.ToBoolean below.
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
                    
                    // EncryptionKey and InitializationVector are taken as raw strings, with no
                    // check at this point.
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

                    // Unlike most settings, a missing PK1 or PK2 clears the stored key rather than
                    // keeping the old one. Both keys must be read before the CustomerId and
                    // ConnectionName checks below, which depend on them.
                    if (SettingShouldProcess(ref settingElement, "PK1", xmlDoc.Root))
                    {
                        PublicKey1 = settingElement.Value;
                    }
                    else
                    {
                        PublicKey1 = string.Empty;
                    }

                    if (SettingShouldProcess(ref settingElement, "PK2", xmlDoc.Root))
                    {
                        PublicKey2 = settingElement.Value;
                    }
                    else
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

                    // The customer ID is kept only when its element exists and both public keys
                    // are non-blank; otherwise it is emptied. Example: with PK1 present and PK2
                    // absent, PublicKey2 is empty, so CustomerId becomes empty even if the file
                    // holds one.
                    if (SettingShouldProcess(ref settingElement, "CustomerId", xmlDoc.Root) &&
                        !String.IsNullOrWhiteSpace(PublicKey1) && !string.IsNullOrWhiteSpace(PublicKey2))
                    {
                        CustomerId = settingElement.Value;
                    }
                    else
                    {
                        CustomerId = string.Empty;
                    }

                    // Same rule as for CustomerId: the connection name needs both public keys to
                    // be non-blank.
                    if (SettingShouldProcess(ref settingElement, "ConnectionName", xmlDoc.Root) &&
                        !string.IsNullOrWhiteSpace(PublicKey1) && !string.IsNullOrWhiteSpace(PublicKey2))
                    {
                        ConnectionName = settingElement.Value;
                    }
                    else
                    {
                        ConnectionName = string.Empty;
                    }

                    // Post-load maintenance runs only when _throwOnLoadFailure is false. If any
                    // repair flag is set, Save writes the repaired settings to SettingsPath
                    // through the locked save path, including its backup staging, even when the
                    // load came from a stream.
                    if (!_throwOnLoadFailure)
                    {
                        try
                        {
                            RestoreIntuneAdr();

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
                            // The flags are only cleared after a successful Save.
                            _log?.LogDebug("Post load settings maintenance was skipped because it failed (the caller is most likely not elevated): " + ex.GetType().Name + ": " + ex.Message);
                        }
                    }
                }
                else
                {
                    // No setting is changed on this path; the instance keeps the values it held
                    // before processing.
                    _log?.LogWarning("The version of the Settings file is not supported (default settings will be used): " + fileVersion);
                }
            }
        }
        
        /// <summary>
        /// Saves to SettingsPath, with the same locking and backup handling as the overload below.
        /// </summary>
        public void Save()
        {
           Save(SettingsPath);
        }

        /// <summary>
        /// Saves to filename under _settingSaveLocker, so concurrent saves run one at a time. It
        /// decides whether a backup is due, copies the current files to a staging folder,
        /// overwrites them via SaveTo, bumps _settingsSaveVersion, then queues either an immediate
        /// backup of the staged copy or a delayed one. A failure while preparing the backup is
        /// logged and the save still happens. A failure in SaveTo propagates, skipping the version
        /// bump and both backups.
        /// </summary>
        public void Save(string filename)
        {
            lock (_settingSaveLocker)
            {
                // The current files are staged before SaveTo overwrites them; the backup itself is
                // created in the background afterwards.
                string preSaveInstallRoot = null;
                string preSaveStagingFolder = null;
                List<string> preSaveStagedRelativeFiles = null;
                TimeSpan deferredBackupDelay = TimeSpan.Zero;
                try
                {
                    // When a backup is due the delay stays zero, and when it is throttled nothing
                    // is staged, so at most one of the two queue calls below fires.
                    if (ShouldCreateBackup(out preSaveInstallRoot, out deferredBackupDelay))
                    {
                        preSaveStagedRelativeFiles = StagePreSaveSnapshot(preSaveInstallRoot, out preSaveStagingFolder);
                    }
                    else if (deferredBackupDelay > TimeSpan.Zero)
                    {
                        _log?.LogDebug(string.Format(
                            "Settings backup deferred for {0:F0} seconds because the minimum backup interval has not elapsed.",
                            deferredBackupDelay.TotalSeconds));
                    }
                }
                catch (Exception ex)
                {
                    _log?.LogException("while staging a pre-save settings backup", ex);
                    // Reset so that no backup is queued from a snapshot that failed midway.
                    preSaveStagingFolder = null;
                    preSaveStagedRelativeFiles = null;
                }

                SaveTo(filename);
                // Incremented only after SaveTo returns, so it counts completed saves.
                _settingsSaveVersion++;

                if (deferredBackupDelay > TimeSpan.Zero)
                {
                    // While the throttle is active, the backup is handed to
                    // QueueDeferredBackgroundBackup with the remaining wait rather than dropped.
                    QueueDeferredBackgroundBackup(preSaveInstallRoot, deferredBackupDelay);
                }

                // Queued only when staging copied at least one file and produced a staging folder.
                if (preSaveStagedRelativeFiles != null && preSaveStagedRelativeFiles.Any() && !string.IsNullOrEmpty(preSaveStagingFolder))
                {
                    QueueBackgroundBackup(
                        preSaveInstallRoot,
                        preSaveStagingFolder,
                        preSaveStagedRelativeFiles,
                        SettingsBackupFolder);
                }
            }
        }

        /// <summary>
        /// Overload for callers that only need the decision and the install root; the computed
        /// delay is discarded.
        /// </summary>
        private bool ShouldCreateBackup(out string installRoot)
        {
            TimeSpan deferredBackupDelay;
            return ShouldCreateBackup(out installRoot, out deferredBackupDelay);
        }

        /// <summary>
        /// Decides whether a backup is due now. The install root comes from the registry value
        /// "Path"; without it, no backup is made and no delay is set. An interval of zero turns
        /// throttling off. Otherwise the newest Settings*.cab in the Backup folder under the root
        /// is measured against the interval. Example: with an interval of 300 seconds and the
        /// newest cab written 120 seconds ago, it returns false with a delay of 180 seconds; at 300
        /// seconds or more, it returns true.
        /// </summary>
        private bool ShouldCreateBackup(out string installRoot, out TimeSpan deferredBackupDelay)
        {
            deferredBackupDelay = TimeSpan.Zero;
            installRoot = _velverenRegistryProvider.GetRegistryValue("Path");
            if (string.IsNullOrEmpty(installRoot))
            {
                installRoot = null;
                return false;
            }

            int interval = GetBackupMinIntervalSeconds();
            if (interval <= 0)
            {
                return true;
            }

            // A missing Backup folder, or one with no matching cab, counts as no recent backup and
            // allows one.
            try
            {
                var backupDir = new DirectoryInfo(Path.Combine(installRoot, "Backup"));
                if (!backupDir.Exists)
                {
                    return true;
                }

                DateTime lastWrite = DateTime.MinValue;
                foreach (var file in backupDir.GetFiles("Settings*.cab"))
                {
                    if (file.LastWriteTimeUtc > lastWrite)
                    {
                        lastWrite = file.LastWriteTimeUtc;
                    }
                }

                if (lastWrite == DateTime.MinValue)
                {
                    return true;
                }

                // Both times are UTC, so daylight-saving changes do not shift the measured age.
                var age = DateTime.UtcNow - lastWrite;
                if (age.TotalSeconds >= interval)
                {
                    return true;
                }

                deferredBackupDelay = TimeSpan.FromSeconds(interval) - age;
                return false;
            }
            catch (Exception ex)
            {
                // An error while checking the throttle leads to making a backup rather than
                // skipping it.
                _log?.LogException("while evaluating the settings backup throttle", ex);
                return true;
            }
        }

        /// <summary>
        /// Reads SettingsBackupMinIntervalSeconds from the registry, falling back to
        /// DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS. Text that does not parse, or a negative
        /// number, also gives the default: "abc" or "-5" yield the default. "0" is kept and
        /// disables the throttle in ShouldCreateBackup.
        /// </summary>
        private int GetBackupMinIntervalSeconds()
        {
            string raw = _velverenRegistryProvider.GetRegistryValueOrDefault(
                "SettingsBackupMinIntervalSeconds",
                DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS.ToString(System.Globalization.CultureInfo.InvariantCulture));

            if (!int.TryParse(raw, out int parsed) || parsed < 0)
            {
                return DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS;
            }

            return parsed;
        }

        /// <summary>
        /// Copies the files listed by GetSettingsFileSet, taken as paths relative to installRoot,
        /// into a new uniquely named folder under the temp path, keeping their subfolders. Listed
        /// files that do not exist are skipped. Returns the relative paths actually copied and sets
        /// stagingFolder only when at least one file was copied. Otherwise the empty folder is
        /// removed and null is returned, so Save queues nothing. Copy errors propagate to Save,
        /// which logs them.
        /// </summary>
        private List<string> StagePreSaveSnapshot(string installRoot, out string stagingFolder)
        {
            stagingFolder = null;

            var fileSet = GetSettingsFileSet();
            if (fileSet == null || !fileSet.Any())
            {
                return null;
            }

            // The GUID in "N" format (32 hex digits, no hyphens) gives each staging run its own
            // folder.
            string staging = Path.Combine(Path.GetTempPath(), "VelverenSettingsBackup_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(staging);

            var staged = new List<string>();
            foreach (string relative in fileSet)
            {
                string source = Path.Combine(installRoot, relative);
                if (!File.Exists(source))
                {
                    continue;
                }

                string target = Path.Combine(staging, relative);
                // Needed for relative paths with subfolders. For a file at the top level it
                // targets the staging folder itself, which already exists.
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(source, target, true);
                staged.Add(relative);
            }

            if (!staged.Any())
            {
                TryDeleteDirectory(staging);
                return null;
            }

            stagingFolder = staging;
            return staged;
        }

        /// <summary>
        /// Starts the backup on the thread pool and returns at once, so Save holds its lock only
        /// for the save itself and does not wait for the backup. The returned task is not kept, so
        /// its outcome is not observed here. The backup works from the staged copy, since SaveTo
        /// has already overwritten the originals.
        /// </summary>
        private void QueueBackgroundBackup(
            string installRoot,
            string stagingFolder,
            List<string> stagedRelativeFiles,
            string settingsBackupFolder)
        {
            Task.Run(() => CreateBackgroundBackupAsync(
                installRoot,
                stagingFolder,
                stagedRelativeFiles,
                settingsBackupFolder));
        }



        #endregion

    }
}
