/*
 * Decides which superseded Win32 apps to delete, builds IntuneWin packages, and produces the
 * PowerShell requirement and detection rules that a TenantSynchronizer job attaches to Intune
 * apps. ResolveSupersededAppsToDelete is a static selection step with no side effects beyond
 * logging, and its result can be handed to DeleteSupersededApps, which removes each app through
 * the Intune service in turn. Requirement and detection rules share one pipeline: an embedded
 * script template is filled in, length-adjusted, saved to a named folder, and signed only when the
 * tenant enables signing and supplies a thumbprint, which is the same condition that sets
 * enforceSignatureCheck on the rule. The instance helpers rely on shared state in _tenant,
 * _settings, _logger and the Intune service, and the remaining helpers check credential expiry
 * against a 30 day window and test the cloud connection.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using AlroRex;
using AlroRex.Cloud;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Intune;
using AlroRex.Notifications;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using AlroRex.Publishing.Intune;
using AlroRex.Publishing;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using Quartz;
using CylaTra;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        /// <summary>
        /// Resolves the list of Win32 apps that should be deleted 
        /// based on tenant retention settings.
        /// </summary>
        /// <remarks>
        /// No cloud, storage, filesystem, or time dependencies.
        /// </remarks>
        public static List<Win32LoBApp> ResolveSupersededAppsToDelete(
            int intuneRetainApps,
            List<Win32LoBApp> supersededApps,
            string latestPublishedAppId,
            string appTitle,
            Enums.ProductType type,
            VelverenLogger? logger = null)
        {
            // The retention logic only makes sense for app products that
            // can be both superseded and re-published.
            // TaskSequence products are rejected.
            if ((!type.HasFlag(Enums.ProductType.Win32App) && !type.HasFlag(Enums.ProductType.EssentialApp)) || type.HasFlag(Enums.ProductType.TaskSequence))
            {
                // The type check runs before the try block, so a bad type is thrown without the
                // retention error log; a type carrying TaskSequence is rejected even when Win32App
                // or EssentialApp is also set.
                throw new ArgumentOutOfRangeException(nameof(type), type, "Invalid type provided for superseded product retention check");
            }

            // Only ArgumentOutOfRangeException, as thrown by CheckRetentionInBounds, is caught
            // below, logged and rethrown, so callers still receive it.
            try
            {
                // Hard bounds protection to prevent misconfigured retention
                // values from silently deleting unintended applications.
                CheckRetentionInBounds(intuneRetainApps);

                // Stays empty, and is returned empty, when the superseded count does not exceed
                // the retention count, which includes an empty input list.
                var appsToDelete = new List<Win32LoBApp>();

                logger?.LogInformation($"Found {supersededApps.Count} superseded {type}s for {appTitle}");

                // The comparison is strict: with 3 superseded apps and a retention of 3 nothing is
                // selected for deletion.
                if (supersededApps.Count > intuneRetainApps)
                {
                    logger?.LogInformation($"Should only retain {intuneRetainApps} superseded {type}s");

                    // Apply retention based on newest-first ordering.
                    // Only the oldest superfluous versions are deleted.
                    var appsToDeleteList = supersededApps.OrderByDescending(x => x.createdDateTime).Skip(intuneRetainApps).ToList();

                    // Example: five superseded apps with a retention of 2 are sorted newest first,
                    // the first two are skipped, and the three oldest reach this loop in
                    // newest-to-oldest order.
                    foreach (var appToDelete in appsToDeleteList)
                    {
                        // Defensive guard: never delete the currently published application.
                        // This protects against race conditions, Intune propagation delays,
                        // and unexpected relationship metadata.
                        if (intuneRetainApps == 0 && appToDelete.id.Equals(latestPublishedAppId, StringComparison.InvariantCultureIgnoreCase))
                        {
                            // The guard applies only when retention is 0, because with any
                            // positive retention the newest entries were already skipped above;
                            // the id match ignores case, so the published app is left out of the
                            // result even if it appears in the superseded list.
                            continue;
                        }

                        logger?.LogInformation($"This {type} will be deleted: {appToDelete.displayName}");
                        // The result keeps the newest-first order of the sorted list.
                        appsToDelete.Add(appToDelete);
                    }
                }

                return appsToDelete;
            }
            catch (ArgumentOutOfRangeException)
            {
                logger?.LogError($"{type} retention value out of bounds.");
                // A bare throw keeps the original exception and stack trace for the caller.
                throw;
            }
        }

        /// <summary>
        /// Validates deletion retention bounds.
        /// </summary>
        private static void CheckRetentionInBounds(int intuneRetainApps)
        {
            // The accepted range is 0 to 10 inclusive; for example 0 and 10 pass, while -1 and 11
            // throw.
            if (intuneRetainApps <= -1 || intuneRetainApps >= 11)
            {
                throw new ArgumentOutOfRangeException(intuneRetainApps.ToString(), "Cannot be lower than 0 or higher than 10");
            }
        }

        /// <summary>
        /// Deletes the apps one after another, awaiting each Intune call before the next, so an
        /// exception from one deletion stops the loop and the later apps in the list are not
        /// deleted.
        /// </summary>
        private async Task DeleteSupersededApps(List<Win32LoBApp> appsToDelete)
        {
            if (appsToDelete.Any())
            {
                foreach (var appToDelete in appsToDelete)
                {
                    _logger?.LogInformation("Deleting " + appToDelete.displayName);
                    // The app is removed by its Intune id, not by display name.
                    await _intuneService.DeleteApplication(appToDelete.id).ConfigureAwait(false);
                }
            }
        }

        private async Task<IntuneWinInfo> CreateIntuneWinPackage(string sourceFolder, string setupFile, string outputFolder)
        {
            _logger?.LogInformation("Build the IntuneWin file");
            IntuneWinInfo result;

            // Due to Rest API errors, it is not always possible to update existing Intune content. The update fails with a very generic error sometimes.
            // we will force the crypto info in this case. We will copy the old crypto info but with different content files.
            // not sure reusing the init vector is not something weird to do but it seems to be the only way.
            if (!string.IsNullOrEmpty(_settings.EncryptionKey) && !string.IsNullOrEmpty(_settings.InitializationVector))
            {
                // The predefined crypto path needs both the key and the initialization vector to
                // be non-empty; if either one is missing, the builder is called without them.
                _logger?.LogDebug("Will use predefined crypto settings");
                // Both settings are stored as Base64 text, so Convert.FromBase64String throws
                // FormatException for invalid text before the builder runs.
                result = await IntuneWinBuilder.Create(sourceFolder, setupFile, outputFolder, Convert.FromBase64String(_settings.EncryptionKey), Convert.FromBase64String(_settings.InitializationVector)).ConfigureAwait(false);
            }
            else
            {
                result = await IntuneWinBuilder.Create(sourceFolder, setupFile, outputFolder).ConfigureAwait(false);
            }

            _logger?.LogDebug("Crypto info: EncryptionKey and InitializationVector generated");
            return result;
        }

        /// <summary>
        /// Prepend data at the start of a file
        /// </summary>
        /// <param name="data">Data to prepend</param>
        /// <param name="sourceFilePath">Source file's path</param>
        /// <param name="destinationFilePath">Destination file's path</param>
        private void PrependFile(byte[] data, string sourceFilePath, string destinationFilePath)
        {
            // The source is opened read-only and the destination is created or truncated, so any
            // existing destination content is replaced by the data followed by the whole source.
            using (var source = new FileStream(sourceFilePath, FileMode.Open, FileAccess.Read))
            using (var destination = new FileStream(destinationFilePath, FileMode.Create, FileAccess.Write))
            {
                // Writing the data first places it at offset 0; the copy then appends the source
                // from its beginning, since that stream was just opened.
                destination.Write(data, 0, data.Length);
                source.CopyTo(destination);
            }
        }

        /// <summary>
        /// The template is read from an embedded resource named after this type's namespace plus
        /// ".IntuneUpdateDetectionScript.ps1", so renaming either one changes which resource is
        /// looked up.
        /// </summary>
        private string CreatePowerShellIntuneScript(PowershellDetectionScriptInfo powershellInfo, string logName)
        {
            _logger?.LogInformation("Creating PowerShell detection script.");
            // Starts empty so that the helper's output becomes the whole script.
            var powershellScript = string.Empty;
            var assembly = Assembly.GetExecutingAssembly();

            using (var stream = assembly.GetManifestResourceStream(GetType().Namespace + ".IntuneUpdateDetectionScript.ps1"))
            {
                // The helper receives the open resource stream, so it has to read the template
                // before the using block disposes the stream.
                powershellScript += SynchronizationHelper.CreateIntunePowerShellScript(powershellInfo, logName, stream, _logger);
            }

            _logger?.LogDebug($"Intune detection script is {powershellScript.Length} bytes long.");

            // When the helper flags the current length, a single trailing space is appended,
            // making the script one character longer with its content unchanged.
            if (IntuneSynchronizationHelper.IsCursedNumber(powershellScript.Length))
            {
                powershellScript += " ";
            }

            return powershellScript;
        }

        private RequirementRule[] GetIntuneRequirementRules(Package newIntuneObj)
        {
            // The label follows the same precedence as the naming below: WinGet first, then custom
            // pipeline, otherwise no label.
            _logger?.LogDebug("Processing PowerShell requirement script for " + (newIntuneObj.IsWinGet ? "external " : newIntuneObj.UsesCustomPublishingPipeline ? "custom " : string.Empty) + "update");
            
            // Built with the Requirement purpose, while the detection path uses the two-argument
            // constructor for the same package type.
            var powershellInfo = new PowershellDetectionScriptInfo(newIntuneObj, PowershellDetectionScriptInfo.ScriptPurpose.Requirement, _applicableArchitectureService);

            // These default log and folder names apply to packages that are neither WinGet nor
            // custom-pipeline.
            var logName = "RallaTix-SoftwareUpdateDetectionScript.log";
            var folderName = "Detection Method Scripts for Intune Updates";

            // WinGet is checked first, so a package that is both WinGet and custom-pipeline gets
            // the external names.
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

            var powershellScript = CreatePowerShellIntuneScript(powershellInfo, logName);
            // The saved file's full path is used both for signing and by the rule below, so the
            // rule always points to the file that signing acted on.
            var scriptFile = SynchronizationHelper.SaveDetectionScript(powershellScript, $"{newIntuneObj.Sdp.Title} - Intune Update Requirement Rule", folderName, false);

            // Signing needs both the tenant flag and a non-empty thumbprint; enforceSignatureCheck
            // below uses the identical condition, so Intune only enforces signatures on scripts
            // signed here.
            if (_tenant.PublishingSettings.SignDetectionScripts && !string.IsNullOrEmpty(_tenant.PublishingSettings.CodeSigningCertificateThumbprint))
            {
                SynchronizationHelper.SignDetectionScript(scriptFile.FullName, _tenant.PublishingSettings.CodeSigningCertificateThumbprint, _tenant.PublishingSettings.CodeSigningCertificateStoreName, _settings.TimestampServerUrl, _settings.EnforceTimestamping, false);
            }

            // The display name includes the product id when the search pattern has one, for
            // example "Requirement script: [Title] [id]", and otherwise falls back to a
            // title-based name.
            var temp = newIntuneObj.MatchingSearchPattern.ProductId.HasValue ? $"Requirement script: [{newIntuneObj.Sdp.Title}] [{newIntuneObj.MatchingSearchPattern.ProductId}]" : $"PowerShell requirement script for {newIntuneObj.Sdp.Title}";
            return new RequirementRule[]
            {
                new PowershellScriptRequirementRule(scriptFile.FullName)
                {
                    // The rule passes when the script's string output equals "Applicable"; the
                    // script runs as 64-bit, and its account comes from the app's install
                    // behavior.
                    detectionType = Enums.Win32LobAppPowerShellScriptDetectionType.String,
                    detectionValue = "Applicable",
                    enforceSignatureCheck = _tenant.PublishingSettings.SignDetectionScripts && !string.IsNullOrEmpty(_tenant.PublishingSettings.CodeSigningCertificateThumbprint),
                    displayName = temp,
                    @operator = Enums.Win32LobAppDetectionOperator.Equal,
                    runAs32Bit = false,
                    runAsAccount = ResolveRequirementScriptRunAsAccountType(newIntuneObj.MatchingSearchPattern.AppInstallBehavior)
                }
            };
        }

        /// <summary>
        /// Generate Win32 application detection rules for an application
        /// </summary>
        /// <param name="intuneApp">Application to generate detection rule for</param>
        /// <param name="packageType">An object indicating why the detection script is created</param>
        /// <returns>One or more detection rules</returns>
        private DetectionRule[] GetIntuneDetectionRules(Package intuneApp, Enums.IntuneObjectType packageType)
        {
            _logger?.LogDebug($"Processing PowerShell detection script for {packageType}");

            // Uses the default-purpose script info, so the same template is turned into detection
            // logic rather than the requirement check.
            var powershellInfo = new PowershellDetectionScriptInfo(intuneApp, _applicableArchitectureService);
            // Log and folder names come from helpers keyed on the package type, unlike the fixed
            // names in the requirement path.
            var logName = SynchronizationHelper.GetIntuneDetectionScriptLogFileName(intuneApp, packageType);
            var folderName = SynchronizationHelper.GetIntuneDetectionScriptFolderName(intuneApp, packageType);

            var powershellScript = CreatePowerShellIntuneScript(powershellInfo, logName);
            var scriptFile = SynchronizationHelper.SaveDetectionScript(powershellScript, $"{intuneApp.Sdp.Title} - Detection Method", folderName, false);

            if (_tenant.PublishingSettings.SignDetectionScripts && !string.IsNullOrEmpty(_tenant.PublishingSettings.CodeSigningCertificateThumbprint))
            {
                SynchronizationHelper.SignDetectionScript(scriptFile.FullName, _tenant.PublishingSettings.CodeSigningCertificateThumbprint, _tenant.PublishingSettings.CodeSigningCertificateStoreName, _settings.TimestampServerUrl, _settings.EnforceTimestamping, false);
            }

            // When an extra path is configured, the saved script is also copied there; because the
            // copy runs after signing, the copy carries the same signature.
            if (!string.IsNullOrEmpty(DetectionScriptAdditionalPath))
            {
                FileSystem.CopyFile(scriptFile, DetectionScriptAdditionalPath);
            }

            // Returns one rule whose enforceSignatureCheck mirrors the signing condition above.
            return new DetectionRule[]
            {
                new PowerShellScriptDetectionRule(scriptFile.FullName)
                {
                    enforceSignatureCheck = _tenant.PublishingSettings.SignDetectionScripts && !string.IsNullOrEmpty(_tenant.PublishingSettings.CodeSigningCertificateThumbprint),
                    runAs32Bit = false
                }
            };
        }

        private Enums.RunAsAccountType ResolveInstallRunAsAccountType(ScriptRunnerEnums.InstallationBehavior appInstallBehavior)
        {
            // Any install behavior other than User maps to System.
            if (appInstallBehavior != ScriptRunnerEnums.InstallationBehavior.User)
            {
                return Enums.RunAsAccountType.System;
            }

            return Enums.RunAsAccountType.User;
        }

        private Enums.RunAsAccountType ResolveRequirementScriptRunAsAccountType(ScriptRunnerEnums.InstallationBehavior appInstallBehavior)
        {
            // Same mapping as ResolveInstallRunAsAccountType: only User gives User, and every
            // other behavior gives System.
            if (appInstallBehavior != ScriptRunnerEnums.InstallationBehavior.User)
            {
                return Enums.RunAsAccountType.System;
            }

            return Enums.RunAsAccountType.User;
        }

        private async Task UpdateAppRoleScopeTags(Win32LoBApp app, ICollection<string> roleScopeTagIds)
        {
            // The app object and the tag ids are passed unchanged to the Intune service.
            await _intuneService.UpdateAppRoleScopeTagIdsAsync(app, roleScopeTagIds).ConfigureAwait(false);
        }

        private async Task UpdateEspSelectedApps(DeviceEnrollmentConfiguration esp)
        {
            // ToList copies the selected app ids into a new list, which is sent together with the
            // profile id.
            await _intuneService.UpdateEspSelectedMobileAppIdsAsync(esp.id, esp.selectedMobileAppIds.ToList()).ConfigureAwait(false);
        }

        /// <summary>
        /// As an async void method, callers cannot await it or observe its failures; exceptions
        /// raised inside are caught and logged below.
        /// </summary>
        private async void NotifyOnSecretExpiration()
        {
            try
            {
                var registeredApplication = await _intuneService.GetRegisteredApplication().ConfigureAwait(false);
                var utcNow = DateTime.UtcNow;
                // Set once a credential matching the tenant's configured secret or certificate is
                // found; on its own it does not mean the credential is close to expiry.
                var expiring = false;

                if (_tenant.AuthenticationSettings.UseSecretAuth)
                {
                    _logger?.LogInformation("Checking if AppSecret is near expiration");
                    PasswordCredential appSecret = null;
                    foreach (var passwordCredential in registeredApplication.passwordCredentials.Items)
                    {
                        // Matches by prefix: the configured secret must start with the
                        // credential's hint, and the first matching credential wins.
                        if (_tenant.AuthenticationSettings.ApplicationSecret.StartsWith(passwordCredential.hint))
                        {
                            expiring = true;
                            appSecret = passwordCredential;
                            break;
                        }
                    }

                    if (expiring)
                    {
                        // If endDateTime has no value, reading .Value throws
                        // InvalidOperationException, which the outer catch logs.
                        var remaining = appSecret.endDateTime.Value.Subtract(utcNow);
                        // A warning is raised only inside 30 days; for example 29.5 days left
                        // warns, 30 days does not, and an already expired credential gives a
                        // negative value and also warns.
                        if (remaining.TotalDays < 30)
                        {
                            _logger?.LogWarning($"Your AppSecret {appSecret.displayName} will expire on {appSecret.endDateTime.Value}");
                            _notifier.AddNotification(new Notification(Enums.TaskKind.TenantUpdated)
                            {
                                ErrorMessage = $"{_tenant.AuthenticationSettings.FriendlyName}: Your AppSecret [{appSecret.displayName}] will expire after {appSecret.endDateTime.Value} UTC.",
                                Status = Enums.PublishingResult.Warning,
                                TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                                TenantId = _tenant.Id
                            });
                        }
                    }
                    else
                    {
                        _logger?.LogWarning("Unable to identify the AppSecret");
                    }
                }
                else
                {
                    _logger?.LogInformation("Checking if AppCert is near expiration");
                    KeyCredential certificate = null;
                    foreach (var keyCredential in registeredApplication.keyCredentials.Items)
                    {
                        // A null configured thumbprint is treated as empty, so it matches only a
                        // credential whose identifier is also null or empty.
                        var appCertificateThumbprint = _tenant.AuthenticationSettings.ApplicationCertificateThumbprint ?? "";
                        // String == is an exact, case-sensitive ordinal comparison, so thumbprints
                        // that differ only in letter case do not match.
                        if (appCertificateThumbprint == (keyCredential.customKeyIdentifier ?? ""))
                        {
                            expiring = true;
                            certificate = keyCredential;
                            break;
                        }
                    }

                    if (expiring)
                    {
                        var remaining = certificate.endDateTime.Value.Subtract(utcNow);
                        if (remaining.TotalDays < 30)
                        {
                            _logger?.LogWarning($"Your AppCert {certificate.customKeyIdentifier} will expire on {certificate.endDateTime.Value}");
                            _notifier.AddNotification(new Notification(Enums.TaskKind.TenantUpdated)
                            {
                                ErrorMessage = $"{_tenant.AuthenticationSettings.FriendlyName}: The certificate used to authenticate to this tenant will expire after {certificate.endDateTime.Value} UTC.",
                                Status = Enums.PublishingResult.Warning,
                                TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                                TenantId = _tenant.Id
                            });
                        }
                    }
                    else
                    {
                        _logger?.LogWarning("Unable to identify the Cert");
                    }
                }
            }
            catch (Exception e)
            {
                // Failures, including the registered application lookup, are logged and not
                // rethrown.
                _logger?.LogException("while checking for secret expiration", e);
            }
        }

        private async Task<bool> IsCloudConnected()
        {
            try
            {
                // Both catalog and storage must report connected; because of ||, storage is not
                // queried when the catalog check already returns false.
                if (!await _velverenCatalogService.IsConnected(_cancellationToken) || !await _velverenStorageService.IsConnected(_cancellationToken))
                {
                    _logger?.LogWarning("The service is not connected to the RallaTix cloud.");
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                // Any exception from either check is logged, and control then falls through to
                // return false.
                _logger?.LogException("while checking the connection to the RallaTix cloud.", e);
            }

            return false;
        }

        /// <summary>
        /// Groups the Local and Embedded package sources into one shared static array.
        /// </summary>
        private static readonly Enums.PackageSource[] CustomPipelineFeeds =
            { Enums.PackageSource.Local, Enums.PackageSource.Embedded };
    }
}
