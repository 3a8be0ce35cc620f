/*
 * Applies a postponed ConfigMgr application release, cached on disk with its sdp.xml and
 * AppInfo.xml, to the existing application it supersedes, and prunes old postponed-binary cache
 * folders. UpdateAppWithPostponedBinaryCore resolves the superseded release, checks pause and
 * selective-sync flags, builds and signs a detection script, stages and validates content, and can
 * keep a retained copy of the old application. It then renames the old content folder to the new
 * package id, copies the new binary into it, rewrites the SmsApplication and records one
 * notification. It shares state with its caller through the ref parameters retainedCopy and
 * pendingRename, which it sets while a folder rename is outstanding and clears once ConfigMgr
 * points at the new folder. CleanPostponedBinaryFolder deletes cache folders whose last write is
 * older than twice the effective delay.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Management;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.UpdateServices.Administration;
using AlroRex;
using AlroRex.ConfigMgr;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.ConfigMgr;
using NorviNor.My.Resources;
using velveren.Logger;
using velveren.Logger.Extensions;
using MsiReader;
using Task = System.Threading.Tasks.Task;
using Tasks = System.Threading.Tasks;

namespace NorviNor
{
    /// <summary>
    /// Class that does the sccm specific sync operations
    /// </summary>
    public partial class Worker
    {
        /// <summary>
        /// Returns early with no notification when the matched application is paused
        /// (NotifyPausedProduct reports that instead), is not picked for selective sync, or is
        /// missing from installableApplications. The three Try steps add their own failure
        /// notification and return. None of these early returns deletes sourceFolder, so the cache
        /// survives for a later run. Exceptions thrown while copying content propagate to the
        /// caller.
        /// </summary>
        private void UpdateAppWithPostponedBinaryCore(ref Notificator notifier, ref IDownloader syncDownloader, ref List<Package> installableApplications, DirectoryInfo sourceFolder, Enums.PackageSource packageSource, string stagedScriptsFolder, ref RetainedAppCopy retainedCopy, ref ContentFolderRename pendingRename)
        {
            SoftwareDistributionPackage updateSdp = new SoftwareDistributionPackage(Path.Combine(sourceFolder.FullName, "sdp.xml"));
            updateSdp.ClearPrependingTitle();

            bool isZippedContent = updateSdp.IsZippedContent();
            string mainFile = updateSdp.GetMainFile();

            DirectoryInfo extractedFilesDirectory = new DirectoryInfo(Path.Combine(sourceFolder.FullName, "Extracted Files"));
            // Zipped content counts as extracted only once the "Extracted Files" folder exists.
            // For example, zipped with that folder present reads from sourceFolder\Extracted
            // Files. Zipped without it, or not zipped, reads from sourceFolder itself.
            bool extractionInProgress = isZippedContent && !extractedFilesDirectory.Exists;
            string contentSourceFolder = (isZippedContent && !extractionInProgress) ? extractedFilesDirectory.FullName : sourceFolder.FullName;

            FileInfo updatefile = new FileInfo(Path.Combine(contentSourceFolder, mainFile));

            var appInfo = new SearchPattern(Path.Combine(sourceFolder.FullName, "AppInfo.xml"));
            // updateApplication is built from the cached package's own source. The later Package
            // instances instead use the source of the matched installable application.
            Package updateApplication = new Package(updateSdp, appInfo, packageSource);

            var versionNumber = updateSdp.GetCleanTitle().ExtractReleaseNumber();

            var configMgrAppContentResolver = new ConfigMgrProductContentResolver(this.Settings.PackageSourceFolder, updateApplication, _loggerFactory);
            configMgrAppContentResolver.Resolve();

            // Prepare notification object
            Notification notification = new Notification(Enums.TaskKind.PackageUpdateWithLocalContent, updateApplication, Enums.PublishingResult.Warning);

            _logger?.LogInformation($"Binary file: {updatefile.FullName}");

            // The size is read here, before any copy or rename, and is reported on the
            // notification only on success. FileInfo.Length throws if the main file is absent from
            // contentSourceFolder.
            long size = updatefile.Length;

            _logger?.LogDebug("Digest of downloaded payload match digest in catalog");

            // Without a superseded release nothing in ConfigMgr is touched. The else branch only
            // records a warning, and the cache folder is still deleted at the end.
            if (configMgrAppContentResolver.SupersededReleaseFound)
            {
                var superSedeReleaseConfigMgr = configMgrAppContentResolver.SupersededRelease;

                //search list for delayed application so that we can get an updated data
                Package appToPostpone = installableApplications.FirstOrDefault(app => app.MatchingSearchPattern.ProductId.Equals(appInfo.ProductId) && app.MatchingSearchPattern.ConfigId == appInfo.ConfigId);

                // A match needs both the same ProductId and the same ConfigId. A product that
                // appears under another configuration is treated as not found and is skipped with
                // a warning.
                if (appToPostpone != null)
                {
                    // The flags are looked up as a ConfigMgr application, using the source of the
                    // matched installable entry rather than packageSource.
                    var postponeAppFlags = _coreSettingsService.GetProductFlags(Enums.ProductType.ConfigMgrApp, appToPostpone.Source, appInfo.ProductId.Value, null, appInfo.ConfigId);

                    if (postponeAppFlags.IsPaused)
                    {
                        SynchronizationHelper.NotifyPausedProduct(appToPostpone, postponeAppFlags.PauseFlag, notifier, Enums.TaskKind.PackagePaused, _logger);
                        return;
                    }

                    if (SelectiveSync && !postponeAppFlags.PublishNow)
                    {
                        _logger?.LogInformation($"The postponed ConfigMgr application {appInfo.Product} is not selected for Selective Sync, It will not be processed.");
                        return;
                    }

                    // An expired pause does not stop processing. The stored pause flag is updated
                    // and the method carries on with the update.
                    if (postponeAppFlags.PauseExpired)
                    {
                        // Pause has expired for the App, so the pause flag is updated
                        if (_coreSettingsService.UpdatePauseFlag(postponeAppFlags.PauseFlag))
                        {
                            _logger?.LogInformation($"Pause has expired for the ConfigMgr application: {appInfo.Product}");
                        }
                    }
                }
                else
                {
                    _logger?.LogWarning($"Unable to find the application {appInfo.ProductId} {appInfo.Product} in the list of selected applications. It will not be processed.");
                    return;
                }


                _logger?.LogDebug($"Updating {superSedeReleaseConfigMgr.PackageDirectory}");

                bool hasCodeSigningCertificate =
                    !string.IsNullOrWhiteSpace(Settings.ConfigMgrCodeSigningCertificateThumbprint);

                // WSUS-certificate signing is wanted only when detection-script signing is on and
                // no ConfigMgr code-signing thumbprint is configured. With signing on and no
                // thumbprint, a missing WsusCertificate aborts with an exception. With a
                // thumbprint set, shouldSignDetectionScript is false and hasCodeSigningCertificate
                // is passed to the signing step.
                bool shouldSignDetectionScript = Settings.SignDetectionScripts && !hasCodeSigningCertificate;

                if (shouldSignDetectionScript && WsusCertificate == null)
                {
                    throw new Exception(Resources.Err_WsusCertMissing);
                }

                var detectionScriptInfo = new PowershellDetectionScriptInfo(updateApplication, _applicableArchitectureService);
                var folderName = SynchronizationHelper.GetConfigMgrDetectionScriptFolderName(appToPostpone);
                var scriptString = CreatePowerShellDetectionScript(detectionScriptInfo);
                var detectionScriptFile = SynchronizationHelper.SaveDetectionScript(scriptString, updateSdp.GetCleanTitle(), folderName, true);

                // On success scriptContentId identifies the signed script and is later assigned to
                // appToDelay.PowerShellDetectionScript.
                if (!TrySignConfigMgrDetectionScript(detectionScriptFile, scriptString, updateSdp.GetCleanTitle(), shouldSignDetectionScript, hasCodeSigningCertificate, ref notification, out var scriptContentId))
                {
                    notifier.AddNotification(notification);
                    return;
                }

                if (!TryStageScriptFiles(updateApplication, stagedScriptsFolder, ref notification, ref syncDownloader))
                {
                    notifier.AddNotification(notification);
                    return;
                }

                // For extracted zipped content the install source is the extraction folder.
                // Otherwise it is the superseded release's own package directory, not the cache
                // folder. It and stagedScriptsFolder are the folders handed to validation for
                // cleanup.
                var installSourceFolder = isZippedContent && !extractionInProgress
                    ? extractedFilesDirectory.FullName
                    : superSedeReleaseConfigMgr.PackageDirectory.FullName;
                string[] sourcesToCleanUp =
                {
                    installSourceFolder,
                    stagedScriptsFolder
                };

                // Validation requires every additional content entry of the matched application
                // plus the main file itself.
                var requiredContentEntryPaths = GetAdditionalContentEntryPaths(appToPostpone)
                        .Concat(new[] { mainFile });

                if (!TryValidateStagedContent(updateSdp.GetCleanTitle(), sourcesToCleanUp, requiredContentEntryPaths, ref notification))
                {
                    notifier.AddNotification(notification);
                    return;
                }

                // The old application is copied before it is changed, so the copy keeps the
                // previous release. If no folder comes back, retentionPinSet stays false and the
                // update block below is skipped. The notification then stays a Warning, but the
                // cache folder is still deleted.
                var shouldRetain = ShouldRetainApp(appInfo);
                var retentionPinSet = false;
                if (shouldRetain)
                {
                    // CopySccmApp receives the superseded release by ref and fills retainedCopy,
                    // which stays set unless the folder rename below succeeds.
                    var retainedAppFolder = CopySccmApp(ref superSedeReleaseConfigMgr, ref notification, out retainedCopy);
                    if (!string.IsNullOrEmpty(retainedAppFolder))
                    {
                        retentionPinSet = true;
                        MoveToConsoleFolderByPackageID(appInfo.SccmFolder, retainedAppFolder);
                        DistributePackage(retainedAppFolder, appInfo, appToPostpone.Source);
                    }
                    else
                    {
                        _logger?.LogError("Unable to determine the PackageId of the copied application. Further processing of the application will be skipped.");
                    }
                }

                // Apply it on the old application as well
                if (!shouldRetain || retentionPinSet)
                {
                    // AppSettings is opened on the old package directory and given the filters
                    // from AppInfo. Its version filter comes from the raw Title, while other steps
                    // use GetCleanTitle.
                    var updatePkg = new AppSettings(superSedeReleaseConfigMgr.PackageDirectory.FullName)
                    {
                        ApplicationNameFilter = appInfo.SqlSearchInclude,
                        ApplicationNameExclude = appInfo.SqlSearchExclude,
                        ApplicationRegExNameFilter = appInfo.RegexAppToSearch,
                        ApplicationVersionFilter = updateSdp.Title.ExtractReleaseNumber(),
                        ApplicationMajorVersionFilter = appInfo.SqlSearchVersionInclude,
                        SilentUninstallArg = appInfo.SilentUninstallArg,
                        EnforcedUninstallArgument = appInfo.EnforcedUninstallArgument,
                        UseUninstallString = appInfo.UseUninstallString,
                        UninstallUseMainFile = appInfo.UninstallUseMainFile,
                        InstallationBehavior = appInfo.AppInstallBehavior,
                        SQLSearchTargets = appInfo.SqlSearchTarget
                    };

                    // The old main file name must be read before UpdateMainFile rewrites the
                    // command line. It is used later to delete the previous binary from the
                    // renamed folder.
                    string uninstallMainFile = AppSettings.GetMainFile(updatePkg.CommandLine);

                    // packageId is captured once and reused for the rename record,
                    // appToDelay.PackageID and RefreshPackageSource.
                    var packageId = updatePkg.PackageID;

                    updatePkg.UpdateMainFile(mainFile);
                    updatePkg.SaveWithRetry();

                    string appToUpdate = _configMgrService.GetPackageName(packageId);

                    _logger?.LogInformation(Resources.Info_UpdatingSccmPackage + " " + appToUpdate + " -> " + updateSdp.GetCleanTitle() + " ");

                    //Rename Update Folder Path
                    string newPath = Path.Combine(superSedeReleaseConfigMgr.PackageDirectory.Parent.FullName, updateSdp.PackageId.ToString());

                    // The content folder keeps its parent and takes the new package id as its
                    // name. For example, ...\App\{oldId} becomes ...\App\{newPackageId}.
                    var app = new Package(updateSdp, appInfo, appToPostpone.Source);

                    string sourceFolderPath = superSedeReleaseConfigMgr.PackageDirectory.FullName;
                    // GetInstallableItem may change app and sourceFolderPath through ref. A null
                    // result takes the else branch, which leaves the content folder un-renamed and
                    // reports a warning.
                    SmsApplication appToDelay = GetInstallableItem(ref app, ref sourceFolderPath);

                    if (appToDelay != null)
                    {
                        var parentDirectory = new DirectoryInfo(newPath);
                        // parentDirectory is the new folder itself, so its Parent is the shared
                        // parent directory. It is created only if it is missing.
                        if (!parentDirectory.Parent.Exists)
                        {
                            parentDirectory.Parent.Create();
                        }

                        // Directory.Move fails if newPath already exists. Once the move succeeds,
                        // pendingRename holds both paths until ConfigMgr has been updated, so a
                        // throw before then leaves the caller a record of the rename. retainedCopy
                        // is cleared at this point.
                        Directory.Move(superSedeReleaseConfigMgr.PackageDirectory.FullName, newPath);

                        pendingRename = new ContentFolderRename(packageId, superSedeReleaseConfigMgr.PackageDirectory.FullName, newPath);
                        retainedCopy = null;

                        try
                        {
                            // For extracted zipped content the whole package is replaced from the
                            // cache folder. Otherwise only the old main file is deleted and the
                            // new binary is copied in, overwriting any file with the same name.
                            if (isZippedContent && !extractionInProgress)
                            {
                                _logger?.LogDebug($"Postponed application {updateSdp.GetCleanTitle()} is zipped content. Replacing full package content in [{newPath}] from postponed cache [{sourceFolder.FullName}].");
                                CopyFilesToFinalDestination(parentDirectory, sourceFolder.FullName, isAppPostponedFileCopy: true, updateFile: mainFile);
                            }
                            else
                            {
                                // Clean old file first
                                File.Delete(Path.Combine(newPath, uninstallMainFile));

                                // Copy file to content library
                                updatefile.CopyTo(Path.Combine(newPath, updatefile.Name), true);
                            }
                        }
                        catch (Exception)
                        {
                            // If a copy fails, the cache folder's LastWriteTime is set to now.
                            // Because cleanup compares against LastWriteTime, this restarts its
                            // age check and keeps the cache for a retry. The original exception is
                            // then rethrown.
                            try
                            {
                                sourceFolder.LastWriteTime = DateTime.Now;
                                sourceFolder.Refresh();
                            }
                            catch (Exception e)
                            {
                                _logger?.LogException($"While updating the last write time For {sourceFolder.FullName}", e);
                            }

                            throw;
                        }

                        // Staged scripts go into the renamed folder after the binary, so both end
                        // up in the same content location.
                        CopyStagedScriptFiles(stagedScriptsFolder, newPath, true);

                        // Get guid of installer
                        if (updateSdp.GetInstallableItemType() == Enums.InstallableItemType.MSI)
                        {
                            // The product code is read from the copied file in newPath. The using
                            // block releases the MSI file before any later step touches that
                            // folder.
                            string msiInstallFilePath = Path.Combine(newPath, updatefile.Name);

                            using (var msiReader = new MsiFile(msiInstallFilePath))
                            {
                                appToDelay.MsiProductCode = msiReader.ProductCode;
                            }
                        }

                        appToDelay.AllowAppTaskSequence = Settings.AllowAppTaskSequence;
                        appToDelay.ApplicableArchitectures = _applicableArchitectureService.CreateFromPackage(appToPostpone);
                        appToDelay.PackageID = packageId;
                        appToDelay.Title = updateSdp.GetCleanTitle();
                        appToDelay.Version = versionNumber;
                        appToDelay.SourcePath = newPath;
                        appToDelay.RunAs32On64 = appInfo.RunAs32On64;

                        // The application counts as uninstallable if any of these holds: a silent
                        // uninstall argument, an enforced uninstall argument, or the
                        // uninstall-string option.
                        appToDelay.CanBeUninstalled = !string.IsNullOrEmpty(appInfo.SilentUninstallArg)
                                                            || !string.IsNullOrEmpty(appInfo.EnforcedUninstallArgument)
                                                            || appInfo.UseUninstallString;
                        // The version is stripped only when the global setting is on and the
                        // custom name has no version token of its own.
                        appToDelay.RemoveAppVersion = !SynchronizationHelper.ContainsVersionToken(appToPostpone.MatchingSearchPattern.CustomName) && Settings.RemoveAppVersion;
                        // Only the first DisplayInfoCollection entry supplies the localized name.
                        appToDelay.CustomLocalizedName = SccmSynchronizationHelper.ApplyLocalizedNamingConvention(appToPostpone.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedName, appToPostpone, _logger);
                        appToDelay.Description = SccmSynchronizationHelper.ResolveLocalizedDescription(appToPostpone, _logger);
                        // The temporary download folder exists only while the icon is fetched and
                        // is disposed right after.
                        using (var downloadingDirectory = new DisposableFolder(Settings.TemporaryFolderLocation))
                        {
                            appToDelay.Icon = SynchronizationHelper.GetAppIcon(
                                application: new Package(updateSdp, appInfo, appToPostpone.Source),
                                exeFolderPath: newPath,
                                tempFolder: downloadingDirectory,
                                downloader: syncDownloader,
                                webDomainList: WebDomainList,
                                velverenStorageService: _velverenStorageService,
                                cancellationToken: CancellationMgr.CancellationToken,
                                additionalContentRepository: Settings.AdditionalContentRepository,
                                logger: _logger);
                        }

                        // A non-empty custom name replaces the clean title assigned a few lines
                        // above.
                        if (!string.IsNullOrEmpty(appInfo.CustomName))
                        {
                            appToDelay.Title = SccmSynchronizationHelper.ApplyNamingConvention(appToPostpone, _logger);
                        }

                        appToDelay.AllowDPFromSiteDefaultBoundary = Settings.AllowDPFromSiteDefaultBoundary;
                        // With SetInstallBehavior off, KillProcess is empty. With it on, the
                        // customized list is used when non-empty, otherwise the default
                        // KillProcessList.
                        appToDelay.KillProcess = appInfo.SetInstallBehavior ?
                                                    !string.IsNullOrEmpty(appInfo.CustomizedKillProcessList) ?
                                                                appInfo.CustomizedKillProcessList :
                                                                appInfo.KillProcessList
                                                    : string.Empty;
                        appToDelay.EstimatedRuntime = appInfo.EstimatedRuntime;
                        appToDelay.MaxRuntime = appInfo.MaxRuntime;
                        appToDelay.LogonRequirement = appInfo.ConfigMgrAppLogonRequirement;
                        appToDelay.RestartBehavior = appInfo.ConfigMgrAppRestartBehavior;
                        appToDelay.ProgramVisibility = appInfo.ConfigMgrAppProgramVisibility;
                        appToDelay.InstallationBehavior = appInfo.AppInstallBehavior;
                        appToDelay.AllowUserInteraction = appInfo.ConfigMgrAllowUserInteraction;
                        // Clearing first keeps registry detection keys from the superseded release
                        // from carrying over. Only the keys in AppInfo remain.
                        appToDelay.RegKeyDetection.Clear();
                        if (appInfo.RegKeyDetection.Any())
                            appToDelay.RegKeyDetection.AddRange(appInfo.RegKeyDetection);

                        appToDelay.PowerShellDetectionScript = scriptContentId;

                        // Transfer featured status to the application
                        appToDelay.IsFeatured = appInfo.IsFeatured;

                        // Get Application Categories
                        appToDelay.AdminCategories.AddRange(appToPostpone.MatchingSearchPattern.SccmAdminCategories);
                        appToDelay.UserCategories.AddRange(appToPostpone.MatchingSearchPattern.SccmUserCategories);
                        // Add security roles if supported (at least one role exists)
                        if (_configMgrService.SecurityScopes.Any() && appToPostpone.MatchingSearchPattern.SccmAppRoleScopeTagIds.Any())
                        {
                            appToDelay.SecurityScopes.AddRange(appToPostpone.MatchingSearchPattern.SccmAppRoleScopeTagIds);
                            appToDelay.EnforceSecurityScopes = appToPostpone.MatchingSearchPattern.SccmEnforceRoleScopeTags;
                        }

                        // Check if we should use an additional path for our detection scripts
                        if (!String.IsNullOrEmpty(DetectionScriptAdditionalPath))
                        {
                            FileSystem.CopyFile(detectionScriptFile, DetectionScriptAdditionalPath);
                        }

                        // A failure to copy ScriptRunner files is logged and does not stop the
                        // update.
                        try
                        {
                            _logger?.LogDebug("Updating ScriptRunner files");
                            SynchronizationHelper.CopyScriptRunner(newPath, "", _logger);
                        }
                        catch (Exception e)
                        {
                            _logger?.LogError(Resources.Err_CopyingScriptRunnerFiles + " " + e.Message);
                        }

                        if (!string.IsNullOrWhiteSpace(Settings.CompanyLogoImagePath))
                        {
                            SynchronizationHelper.CopyCompanyLogo(
                                newPath,
                                Settings.CompanyLogoImagePath,
                                Settings.AdditionalContentRepository,
                                _logger);
                        }

                        // Called after all copies into newPath, so it covers the binary, scripts,
                        // ScriptRunner files and logo.
                        SynchronizationHelper.EnsurePackageRootHasNoReservedFiles(newPath, _logger);

                        _logger?.LogDebug("Performing update for delayed application " + appToDelay.Title);

                        // Update sms package content
                        _configMgrService.UpdateSmsApplication(appToDelay);

                        // After ConfigMgr has the updated application, the rename is reconciled
                        // and pendingRename is cleared. From then on the caller has no outstanding
                        // rename.
                        EnsureConfigMgrUsesRenamedFolder(pendingRename);
                        pendingRename = null;

                        MoveToConsoleFolderByPackageID(appInfo.SccmFolder, appToDelay.PackageID);

                        // Content is refreshed on distribution points only under the
                        // UpdateAndDistribute option.
                        if (Settings.PackageUpdateOption == Enums.PackageUpdateOptions.UpdateAndDistribute)
                        {
                            RefreshPackageSource(packageId);
                        }

                        // The success fields overwrite the Warning state set when the notification
                        // was created, including the size read before the copy.
                        notification.Cause = Enums.Causes.Success;
                        notification.ErrorMessage = string.Empty;
                        notification.Status = Enums.PublishingResult.Success;
                        notification.Size = size;

                        _logger?.LogInformation(Resources.Info_UpdateSmsPackageSuccess + " " + appToUpdate + " -> " + updateSdp.GetCleanTitle() + " ");

                        // Per-app retention overrides the global one: true enables it, false
                        // disables it, and null falls back to Settings.EnableAppRetention. The
                        // range and delete-deployments values fall back to the settings the same
                        // way.
                        if (appInfo.EnableSccmAppRetention == true ||
                            (appInfo.EnableSccmAppRetention == null && Settings.EnableAppRetention))
                        {
                            CleanUpRetainedApps(
                                configMgrAppContentResolver, 
                                appInfo.SccmAppRetentionRange ?? Settings.AppRetentionRange, 
                                appInfo.SccmAppRetentionDeleteDeployments ?? Settings.AppRetentionDeleteDeployments);
                        }
                        // This test is stricter than the cleanup one above. Per-app retention also
                        // needs a range above zero, and the global path also needs a non-empty
                        // SupersededPackages. For example, per-app null, global enabled, range 3
                        // and SupersededPackages null gives false.
                        if ((appInfo.EnableSccmAppRetention == true && appInfo.SccmAppRetentionRange > 0) ||
                            (appInfo.EnableSccmAppRetention == null && Settings.EnableAppRetention && Settings.AppRetentionRange > 0 && (updateSdp.SupersededPackages?.Any() ?? false)))
                        {
                            if (Settings.RemoveAppVersion)
                            {
                                _configMgrService.PutbackVersionNumber(configMgrAppContentResolver);
                            }
                            // Admin categories are removed when the global setting asks for it, or
                            // when per-app retention is on with a positive range and per-app
                            // removal is true.
                            if (Settings.RemoveAdminCategoriesFromRetainedApps ||
                                (appInfo.EnableSccmAppRetention == true && appInfo.SccmAppRetentionRange > 0 &&
                                appInfo.SccmAppRetentionRemoveAdminCategories == true))
                                _configMgrService.RemoveAdminCategories(configMgrAppContentResolver);
                        }
                    }
                    else
                    {
                        notification.Cause = Enums.Causes.Other;
                        notification.ErrorMessage = Resources.Warning_CantCreateAppWithoutFilterOrVersion;
                        notification.Status = Enums.PublishingResult.Warning;
                        _logger?.LogWarning(Resources.Warning_CantCreateAppWithoutFilterOrVersion + $" [{updateSdp.GetCleanTitle()}]");
                    }
                }
            }
            else
            {
                // This is just informational, as the catalog is likely updated slower than the respective vendor site.
                notification.Cause = Enums.Causes.Other;
                notification.ErrorMessage = Resources.Warning_PostponedAppNotFound;
                notification.Status = Enums.PublishingResult.Warning;
                _logger?.LogWarning($"{Resources.Warning_PostponedAppNotFound} based on the supersedence chain For [UpdateId: {updateApplication.Sdp.PackageId}]");
            }
            // Every path that reaches here deletes the cache folder, including the warning
            // outcomes, before the notification is added.
            FileSystem.DeleteFolder(sourceFolder.FullName);
            notifier.AddNotification(notification);
        }

        /// <summary>
        /// Cleanup of old files in the file/ updates folder
        /// </summary>
        [Conditional("RELEASE")]
        private void CleanPostponedBinaryFolder(string sourceFolder, Enums.PackageSource packageSource)
        {
            // Because of the Conditional attribute, calls to this method are dropped from builds
            // where RELEASE is not defined. Any exception outside the per-folder loop is logged as
            // a warning and swallowed.
            try
            {
                if (!string.IsNullOrEmpty(sourceFolder))
                {
                    var check = new DirectoryInfo(sourceFolder);
                    if (check.Exists)
                    {
                        _logger?.LogInformation($"Cleaning up postponed binaries folder: {check.FullName}");
                        //keep folders even after 2 times the delay period
                        DirectoryInfo[] cacheFolders = check.GetDirectories("*-*-*-*-*", SearchOption.TopDirectoryOnly);
                        // Only top-level folders whose names have five dash-separated parts are
                        // candidates. Other folders are never deleted.
                        foreach (var folder in cacheFolders)
                        {
                            try
                            {
                                int effectiveDelay = GetEffectiveDelayForPostponedFolder(folder.FullName, packageSource);
                                // The larger of the folder's own delay and DelayAppUpgrade is
                                // used, and the folder is kept for twice that. For example, delays
                                // of 3 and 7 give days = 7, so a folder is deleted once its last
                                // write is more than 14 days old.
                                int days = Math.Max(effectiveDelay, Settings.DelayAppUpgrade);
                                var ageLimit = DateTime.Now.AddDays(-2 * days);
                                int dateComparison = DateTime.Compare(folder.LastWriteTime, ageLimit);
                                // Only folders strictly older than the limit are deleted,
                                // recursively with all contents.
                                if (dateComparison < 0)
                                {
                                    _logger?.LogInformation($"Deleting expired cached folder: {folder.FullName}");
                                    folder.Delete(true);
                                }
                            }
                            catch (Exception e)
                            {
                                // A failure on one folder is logged and the loop moves on to the
                                // next.
                                _logger?.LogError(Resources.Err_DeletingCacheFolder + ": " + e.Message + " [" + folder.FullName + "]");
                            }
                        }
                    }
                    else
                    {
                        // A missing cache root is created rather than treated as an error.
                        check.Create();
                    }
                }
            }
            catch (Exception)
            {
                _logger?.LogWarning(Resources.Warning_CleaningCacheBinaryFolder);
            }
        }

        /// <summary>
        /// Resolves the postponement delay for the staging directory at <paramref name="postponedFolderPath"/>. Convenience wrapper around <see cref="ResolveDelayForPostponedFolder(string, Enums.PackageSource)"/> that returns the number of whole days the cleanup logic compares against.
        /// </summary>
        private int GetEffectiveDelayForPostponedFolder(string postponedFolderPath, Enums.PackageSource packageSource)
        {
            // TimeSpan.Days takes the whole-day part and drops the rest. For example, 2 days 23
            // hours gives 2.
            return ResolveDelayForPostponedFolder(postponedFolderPath, packageSource).Days;
        }
    }
}
