/*
 * Handles the Intune publishing steps of a tenant sync: retention of superseded apps and their
 * deletion, building IntuneWin packages, generating PowerShell detection and requirement scripts,
 * and checking credential expiry and cloud connectivity. ResolveSupersededAppsToDelete is a
 * static, pure selection step whose result can be passed to DeleteSupersededApps. Both rule
 * builders go through CreatePowerShellIntuneScript, save the script with SynchronizationHelper,
 * and sign it when the tenant asks. That signing condition is reused for enforceSignatureCheck, so
 * Intune only checks signatures on scripts that were signed. Instance members share the injected
 * _intuneService, _settings, _tenant and _logger.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using AlroRex.Intune;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using PelbeFen;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using Quartz;
using Task = System.Threading.Tasks.Task;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        private static readonly Enums.PackageSource[] CustomPipelineFeeds =
        {
            Enums.PackageSource.Customer,
            Enums.PackageSource.WinGet
        };

        /// <summary>
        /// Picks which superseded apps to remove while keeping the newest intuneRetainApps by
        /// createdDateTime. For example, with retain 2 and five superseded apps, they are sorted
        /// newest first, the first two are skipped, and the three oldest are returned. If the count
        /// is at or below the retain value, the result is an empty list.
        /// </summary>
        public static List<Win32LoBApp> ResolveSupersededAppsToDelete(
            int intuneRetainApps,
            List<Win32LoBApp> supersededApps,
            string latestPublishedAppId,
            string appTitle,
            Enums.ProductType type,
            VelverenLogger logger = null)
        {
            // The type must be an Intune app or update. This throw sits outside the try, so the
            // catch below does not log it.
            if (type != Enums.ProductType.IntuneApp && type != Enums.ProductType.IntuneUpdate)
                throw new ArgumentOutOfRangeException("type", type,
                    "Invalid type provided for superseded product retention check");

            try
            {
                // Accepts 0 through 10. A value outside that range throws
                // ArgumentOutOfRangeException, which the catch below logs and rethrows unchanged.
                CheckRetentionInBounds(intuneRetainApps);

                var appsToDelete = new List<Win32LoBApp>();

                logger?.LogInformation($"Found {supersededApps.Count} superseded {type}s for {appTitle}");

                if (supersededApps.Count > intuneRetainApps)
                {
                    logger?.LogInformation($"Should only retain {intuneRetainApps} superseded {type}s");
                    // Sorting newest first before Skip means the retained apps are always the most
                    // recently created ones, whatever order the caller passed.
                    var appsToDeleteIterator = supersededApps.OrderByDescending(x => x.createdDateTime)
                        .Skip(intuneRetainApps).ToList();

                    foreach (var app in appsToDeleteIterator)
                    {
                        // This guard only applies when nothing is retained. Then every superseded
                        // app is a candidate, and this keeps the app whose id matches
                        // latestPublishedAppId, compared without regard to case.
                        if (intuneRetainApps == 0 && app.id.Equals(latestPublishedAppId, StringComparison.InvariantCultureIgnoreCase))
                            continue;

                        logger?.LogInformation($"This {type} will be deleted: {app.displayName}");
                        appsToDelete.Add(app);
                    }
                }


                return appsToDelete;
            }
            catch (ArgumentOutOfRangeException)
            {
                logger?.LogError($"{type} retention value out of bounds.");
                throw;
            }
        }

        /// <summary>
        /// Both bounds are inclusive: -1 and 11 are the first rejected values.
        /// </summary>
        private static void CheckRetentionInBounds(int intuneRetainApps)
        {
            if (intuneRetainApps <= -1 || intuneRetainApps >= 11)
            {
                throw new ArgumentOutOfRangeException(intuneRetainApps.ToString(),
                    "Cannot be lower than 0 or higher than 10");
            }
        }

        /// <summary>
        /// Deletes sequentially, awaiting each call. If one deletion throws, the exception
        /// propagates and the remaining apps in the list are not deleted.
        /// </summary>
        private async Task DeleteSupersededApps(List<Win32LoBApp> appsToDelete)
        {
            if (appsToDelete.Any())
            {
                foreach (var app in appsToDelete)
                {
                    _logger?.LogInformation("Deleting " + app.displayName);
                    await _intuneService.DeleteApplication(app.id).ConfigureAwait(false);
                }
            }
        }

        /// <summary>
        /// Builds the encrypted IntuneWin package from the setup file in sourceFolder and writes it
        /// to outputFolder.
        /// </summary>
        private async System.Threading.Tasks.Task<IntuneWinInfo> CreateIntuneWinPackage(string sourceFolder, string setupFile, string outputFolder)
        {
            _logger?.LogInformation("Build the IntuneWin file");

            IntuneWinInfo intuneWinInfo;
            // Configured crypto material is used only when both the key and the IV are non-empty.
            // If only one is set, the builder's overload without them is used. Both values are
            // Base64 strings, so malformed text makes Convert.FromBase64String throw before any
            // build starts.
            if (!string.IsNullOrEmpty(_settings.EncryptionKey) &&
                !string.IsNullOrEmpty(_settings.InitializationVector))
            {
                _logger?.LogDebug("Will use predefined crypto settings");
                intuneWinInfo = await IntuneWinBuilder.Create(sourceFolder,
                    setupFile,
                    outputFolder,
                    Convert.FromBase64String(_settings.EncryptionKey),
                    Convert.FromBase64String(_settings.InitializationVector)).ConfigureAwait(false);
            }
            else
                intuneWinInfo = await IntuneWinBuilder.Create(sourceFolder,
                    setupFile,
                    outputFolder).ConfigureAwait(false);

            _logger?.LogDebug("Crypto info: EncryptionKey and InitializationVector are set.");

            return intuneWinInfo;
        }

        /// <summary>
        /// Writes data first and then streams the whole source file after it, so the destination
        /// contains the prefix followed by the original bytes. FileMode.Create truncates any
        /// existing destination file.
        /// </summary>
        private void PrependFile(byte[] data, string sourceFilePath, string destinationFilePath)
        {
            using var src = new FileStream(sourceFilePath, FileMode.Open, FileAccess.Read);
            using var dest = new FileStream(destinationFilePath, FileMode.Create, FileAccess.Write);
            dest.Write(data, 0, data.Length);
            src.CopyTo(dest);
        }

        /// <summary>
        /// Loads the script template embedded in this assembly and lets SynchronizationHelper fill
        /// it from powershellInfo. logName is passed through to the helper.
        /// </summary>
        private string CreatePowerShellIntuneScript(PowershellDetectionScriptInfo powershellInfo, string logName)
        {
            _logger?.LogInformation("Creating PowerShell detection script.");

            var intuneScript = string.Empty;

            var currentAssembly = Assembly.GetExecutingAssembly();
            // The resource name is built from the runtime type's namespace plus the file name. The
            // template must therefore be embedded under that namespace.
            using (var stream = currentAssembly.GetManifestResourceStream(GetType().Namespace +
                                                                          ".IntuneUpdateDetectionScript.ps1"))
                intuneScript += SynchronizationHelper.CreateIntunePowerShellScript(powershellInfo, logName, stream, _logger);

            // Length counts string characters, not encoded bytes.
            _logger?.LogDebug($"Intune detection script is {intuneScript.Length} bytes long.");


            // When the helper flags the length, one trailing space is appended, so the returned
            // script is one character longer than the generated one.
            if (IntuneSynchronizationHelper.IsCursedNumber(intuneScript.Length))
                intuneScript += " ";

            return intuneScript;
        }

        /// <summary>
        /// Produces a single PowerShell requirement rule for an update package. The rule passes
        /// when the script outputs the string "Applicable".
        /// </summary>
        private RequirementRule[] GetIntuneRequirementRules(Package newIntuneObj)
        {
            _logger?.LogDebug($"Processing PowerShell requirement script for {(newIntuneObj.IsWinGet ? "external " : newIntuneObj.UsesCustomPublishingPipeline ? "custom " : string.Empty)}update");

            // The Requirement purpose selects the requirement variant of the script info, unlike
            // the detection path, which uses the two-argument constructor.
            var powershellInfo = new PowershellDetectionScriptInfo(newIntuneObj,
                PowershellDetectionScriptInfo.ScriptPurpose.Requirement,
                _applicableArchitectureService);

            var logName = "RallaTix-SoftwareUpdateDetectionScript.log";
            var folderName = "Detection Method Scripts for Intune Updates";

            // WinGet is tested before the custom pipeline, so a package that is both gets the
            // external log and folder names. A package that is neither keeps the defaults above.
            if (newIntuneObj.IsWinGet)
            {
                logName = "RallaTix-ExternalSoftwareUpdateDetectionScript.log";
                folderName = "Detection Method Scripts for External Intune Updates";
            }
            else if (newIntuneObj.UsesCustomPublishingPipeline)
            {
                logName = "RallaTix-CustomSoftwareUpdateDetectionScript.log";
                folderName = "Detection Method Scripts for Custom Intune Updates";
            }

            var scriptString = CreatePowerShellIntuneScript(powershellInfo, logName);

            // Scripts for different titles land in separate files named after Sdp.Title inside the
            // chosen folder.
            FileInfo detectionScriptFile = SynchronizationHelper.SaveDetectionScript(scriptString,
                $"{newIntuneObj.Sdp.Title} - Intune Update Requirement Rule",
                folderName, false);

            // Signing happens after the file is saved and before the rule is built, so the path in
            // the rule points at the signed file.
            if (_tenant.PublishingSettings.SignDetectionScripts &&
                !string.IsNullOrEmpty(_tenant.PublishingSettings.CodeSigningCertificateThumbprint))
            {
                SynchronizationHelper.SignDetectionScript(detectionScriptFile.FullName,
                    _tenant.PublishingSettings.CodeSigningCertificateThumbprint,
                    _tenant.PublishingSettings.CodeSigningCertificateStoreName, _settings.TimestampServerUrl,
                    _settings.EnforceTimestamping, false);
            }

            // When the search pattern has a ProductId, it is included in the display name, for
            // example "Requirement script: [Title] [ProductId]". Otherwise a generic title-based
            // name is used.
            var detectName = newIntuneObj.MatchingSearchPattern.ProductId.HasValue ?
                $"Requirement script: [{newIntuneObj.Sdp.Title}] [{newIntuneObj.MatchingSearchPattern.ProductId}]"
                : $"PowerShell requirement script for {newIntuneObj.Sdp.Title}";

            return new RequirementRule[]
            {
                new PowershellScriptRequirementRule(detectionScriptFile.FullName)
                {
                    // Together, these fields make Intune compare the script's string output for
                    // equality with "Applicable". The script runs as 64-bit, under the account
                    // chosen from the install behavior.
                    detectionType = Enums.Win32LobAppPowerShellScriptDetectionType.@string,
                    detectionValue = "Applicable",
                    enforceSignatureCheck =
                        _tenant.PublishingSettings.SignDetectionScripts &&
                        !string.IsNullOrEmpty(_tenant.PublishingSettings
                            .CodeSigningCertificateThumbprint), // Signature check can only be true if the script is actually signed
                    displayName = detectName,
                    @operator = Enums.Win32LobAppDetectionOperator.equal,
                    runAs32Bit = false,
                    runAsAccount = ResolveRequirementScriptRunAsAccountType(newIntuneObj.MatchingSearchPattern
                        .AppInstallBehavior)
                }
            };
        }

        /// <summary>
        /// Builds the single PowerShell detection rule for an app or update. The log and folder
        /// names are delegated to SynchronizationHelper based on packageType.
        /// </summary>
        private DetectionRule[] GetIntuneDetectionRules(Package intuneApp, Enums.IntuneObjectType packageType)
        {
            _logger?.LogDebug($"Processing PowerShell detection script for {packageType}");

            var powershellInfo = new PowershellDetectionScriptInfo(intuneApp, _applicableArchitectureService);

            var logName = SynchronizationHelper.GetIntuneDetectionScriptLogFileName(intuneApp, packageType);
            var folderName = SynchronizationHelper.GetIntuneDetectionScriptFolderName(intuneApp, packageType);

            var scriptString = CreatePowerShellIntuneScript(powershellInfo, logName);

            var detectionScriptFile =
                SynchronizationHelper.SaveDetectionScript(scriptString, intuneApp.Sdp.Title + " - Detection Method",
                    folderName, false);

            if (_tenant.PublishingSettings.SignDetectionScripts &&
                !string.IsNullOrEmpty(_tenant.PublishingSettings.CodeSigningCertificateThumbprint))
            {
                SynchronizationHelper.SignDetectionScript(detectionScriptFile.FullName,
                    _tenant.PublishingSettings.CodeSigningCertificateThumbprint,
                    _tenant.PublishingSettings.CodeSigningCertificateStoreName, _settings.TimestampServerUrl,
                    _settings.EnforceTimestamping, false);
            }

            // The copy is made after signing, so the extra location receives the same, possibly
            // signed, script that the rule references.
            if (!string.IsNullOrEmpty(DetectionScriptAdditionalPath))
                FileSystem.CopyFile(detectionScriptFile, DetectionScriptAdditionalPath);

            return new DetectionRule[]
            {
                new PowerShellScriptDetectionRule(detectionScriptFile.FullName)
                {
                    enforceSignatureCheck =
                        _tenant.PublishingSettings.SignDetectionScripts &&
                        !string.IsNullOrEmpty(_tenant.PublishingSettings
                            .CodeSigningCertificateThumbprint), // Signature check can only be true if the script is actually signed
                    runAs32Bit = false
                }
            };
        }

        /// <summary>
        /// Maps a per-user install to the user account; every other behavior, including
        /// unrecognized values, runs as system.
        /// </summary>
        private Enums.RunAsAccountType ResolveInstallRunAsAccountType(
            ScriptRunnerEnums.InstallationBehavior appInstallBehavior)
        {
            return appInstallBehavior switch
            {
                ScriptRunnerEnums.InstallationBehavior.User => Enums.RunAsAccountType.user,
                _ => Enums.RunAsAccountType.system
            };
        }

        /// <summary>
        /// Uses the same mapping as the install account, so a requirement script runs under the
        /// same account type as the install.
        /// </summary>
        private Enums.RunAsAccountType ResolveRequirementScriptRunAsAccountType(
            ScriptRunnerEnums.InstallationBehavior appInstallBehavior)
        {
            return appInstallBehavior switch
            {
                ScriptRunnerEnums.InstallationBehavior.User => Enums.RunAsAccountType.user,
                _ => Enums.RunAsAccountType.system
            };
        }

        private async Task UpdateAppRoleScopeTags(Win32LoBApp app,
            ICollection<string> roleScopeTagIds)
        {
            await _intuneService.UpdateAppRoleScopeTagIdsAsync(
                    app, roleScopeTagIds)
                .ConfigureAwait(false);
        }

        private async Task UpdateEspSelectedApps(DeviceEnrollmentConfiguration esp)
        {
            // The selected app ids are copied into a new list before being sent with the
            // configuration id.
            await _intuneService.UpdateEspSelectedMobileAppIdsAsync(esp.id, esp.selectedMobileAppIds.ToList())
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Warns when the app registration's credential in use expires in under 30 days. Because
        /// the method returns void, callers cannot await it. The catch-all logs any failure,
        /// including a null endDateTime on the certificate path.
        /// </summary>
        private async void NotifyOnSecretExpiration()
        {
            try
            {
                var app = await _intuneService.GetRegisteredApplication().ConfigureAwait(false);
                var now = DateTime.UtcNow;
                var isSameSecret = false;

                if (_tenant.AuthenticationSettings.UseSecretAuth)
                {
                    _logger?.LogInformation("Checking if AppSecret is near expiration");

                    CyraTia.Passwordcredential knownSecret = null;

                    // A credential matches when the configured secret starts with its hint. The
                    // first match wins, so two credentials with the same hint resolve to whichever
                    // comes first.
                    foreach (var secret in app.passwordCredentials)
                    {
                        if (_tenant.AuthenticationSettings.ApplicationSecret.StartsWith(secret.hint))
                        {
                            isSameSecret = true;
                            knownSecret = secret;
                            break;
                        }
                    }

                    if (isSameSecret)
                    {
                        // For example, a secret ending 20 days from now gives about 20 days, which
                        // is below 30, so a warning and a notification are produced.
                        var diff = knownSecret.endDateTime.Subtract(now);
                        // An already expired credential gives a negative difference and is
                        // reported too.
                        if (diff.TotalDays < 30)
                        {
                            _logger?.LogWarning(
                                $"Your AppSecret {knownSecret.displayName} will expire on {knownSecret.endDateTime}");

                            var notifyItem =
                                new Notification(Enums.TaskKind.IntuneAuthenicationMethodNearExpiration)
                                {
                                    ErrorMessage = string.Format(
                                        "{0}: Your AppSecret [{1}] will expire after {2} UTC.",
                                        _tenant.AuthenticationSettings.FriendlyName, knownSecret.displayName,
                                        knownSecret.endDateTime),
                                    Status = Enums.PublishingResult.Warning,
                                    TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                                    TenantId = _tenant.Id
                                };

                            _notifier.AddNotification(notifyItem);
                        }
                    }
                    else
                        _logger?.LogWarning("Unable to identify the AppSecret");
                }
                else
                {
                    _logger?.LogInformation("Checking if AppCert is near expiration");

                    KeyCredential knownCert = null;

                    // Each key credential is converted through a JSON token into KeyCredential
                    // before comparison, so only the fields that map by name are populated.
                    foreach (var cert in app.keyCredentials.Select(item => Newtonsoft.Json.Linq.JToken.FromObject(item).ToObject<KeyCredential>()))
                    {
                        // The thumbprint is compared exactly, including case, with
                        // customKeyIdentifier. Nulls on either side are treated as empty strings,
                        // so two missing values count as a match.
                        if ((_tenant.AuthenticationSettings.ApplicationCertificateThumbprint ?? "") == (cert.customKeyIdentifier ?? ""))
                        {
                            isSameSecret = true;
                            knownCert = cert;
                            break;
                        }
                    }

                    if (isSameSecret)
                    {
                        // .Value throws if the matched certificate has no end date. The outer
                        // catch then logs it, and no notification is added.
                        var diff = knownCert.endDateTime.Value.Subtract(now);
                        if (diff.TotalDays < 30)
                        {
                            _logger?.LogWarning(
                                $"Your AppCert {knownCert.customKeyIdentifier} will expire on {knownCert.endDateTime.Value}");

                            var notifyItem =
                                new Notification(Enums.TaskKind.IntuneAuthenicationMethodNearExpiration)
                                {
                                    ErrorMessage = string.Format(
                                         "{0}: The certificate used to authenticate to this tenant will expire after {1} UTC.",
                                        _tenant.AuthenticationSettings.FriendlyName, knownCert.endDateTime.Value),
                                    Status = Enums.PublishingResult.Warning,
                                        TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                                    TenantId = _tenant.Id
                                };

                            _notifier.AddNotification(notifyItem);
                        }
                    }
                    else
                        _logger?.LogWarning("Unable to identify the Cert");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while checking for secret expiration", ex);
            }
        }

        /// <summary>
        /// Returns true only when both the catalog and storage services report a connection.
        /// Because &amp;&amp; short-circuits, storage is not queried if the catalog check is false.
        /// Any exception is logged and yields false.
        /// </summary>
        private async System.Threading.Tasks.Task<bool> IsCloudConnected()
        {
            try
            {
                if (await _velverenCatalogService.IsConnected(_cancellationToken) &&
                    await _velverenStorageService.IsConnected(_cancellationToken)) return true;

                _logger?.LogWarning("The service is not connected to the RallaTix cloud.");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while checking the connection to the RallaTix cloud.", ex);
            }

            return false;
        }

    }
}
