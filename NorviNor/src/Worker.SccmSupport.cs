using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Win32;
using AlroRex;
using AlroRex.Certificate;
using AlroRex.ConfigMgr;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TordeNia;
using TordeNia.ConfigMgr;
using TorriLor;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor
{
    /// <summary>
    /// The ConfigMgr publishing half of the Worker that Worker.Sccm.cs calls: retained copies, content folder
    /// renames, console folders, distribution and the staging checks, over the core's IConfigMgrService.
    /// </summary>
    public partial class Worker
    {
        private IConfigMgrService _configMgrServiceInstance;

        /// <summary>The SMS provider facade, taken from the host's services on first use.</summary>
        private IConfigMgrService _configMgrService => _configMgrServiceInstance ??= _services.GetService<IConfigMgrService>();

        private IApplicableArchitectureService _applicableArchitectureService => _services.GetService<IApplicableArchitectureService>();

        private IVelverenStorageService _velverenStorageService => _services.GetService<IVelverenStorageService>();

        /// <summary>The code-signing certificate that WSUS holds; null when WSUS has none.</summary>
        private X509Certificate2 WsusCertificate => CertManager.GetCodeSigningCertificateFromWsus();

        /// <summary>True while a run started by a "publish now" request of the selected products is going on.</summary>
        private bool SelectiveSync { get; set; }

        /// <summary>
        /// An extra folder that receives a copy of each detection script: the value
        /// DetectionScriptAdditionalPath of the service's registry key, empty when not set.
        /// </summary>
        private static string DetectionScriptAdditionalPath
        {
            get
            {
                using (var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", false))
                {
                    return key?.GetValue("DetectionScriptAdditionalPath") as string;
                }
            }
        }

        /// <summary>A copy of an application made to keep the old release: the source package and its copy.</summary>
        private sealed class RetainedAppCopy
        {
            public RetainedAppCopy(string sourcePackageId, string copyPackageId)
            {
                SourcePackageId = sourcePackageId;
                CopyPackageId = copyPackageId;
            }

            public string SourcePackageId { get; }
            public string CopyPackageId { get; }
        }

        /// <summary>A package folder moved on disk whose new path ConfigMgr does not know yet.</summary>
        private sealed class ContentFolderRename
        {
            public ContentFolderRename(string packageId, string oldPath, string newPath)
            {
                PackageId = packageId;
                OldPath = oldPath;
                NewPath = newPath;
            }

            public string PackageId { get; }
            public string OldPath { get; }
            public string NewPath { get; }
        }

        private string CreatePowerShellDetectionScript(PowershellDetectionScriptInfo detectionScriptInfo)
        {
            var assembly = Assembly.GetExecutingAssembly();
            // The template is embedded under the namespace of the runtime type, as the Intune one is.
            var stream = assembly.GetManifestResourceStream(GetType().Namespace + ".ConfigMgrDetectionScript.ps1");
            return SynchronizationHelper.CreateConfigMgrPowerShellDetectionScript(detectionScriptInfo, stream, _logger);
        }

        /// <summary>
        /// Signs the saved detection script with the ConfigMgr code-signing certificate when one is configured,
        /// else with the WSUS certificate when signing is asked for; scriptContent is what ConfigMgr receives.
        /// </summary>
        private bool TrySignConfigMgrDetectionScript(FileInfo detectionScriptFile, string scriptString, string title, bool shouldSignDetectionScript, bool hasCodeSigningCertificate, ref Notification notification, out string scriptContent)
        {
            scriptContent = scriptString;
            try
            {
                if (hasCodeSigningCertificate)
                {
                    scriptContent = SynchronizationHelper.SignDetectionScript(detectionScriptFile.FullName, Settings.ConfigMgrCodeSigningCertificateThumbprint,
                        Settings.ConfigMgrCodeSigningCertificateStoreName, Settings.TimestampServerUrl, Settings.EnforceTimestamping, true);
                }
                else if (shouldSignDetectionScript)
                {
                    scriptContent = SynchronizationHelper.SignDetectionScript(detectionScriptFile.FullName, WsusCertificate.Thumbprint,
                        "WSUS", Settings.TimestampServerUrl, Settings.EnforceTimestamping, true);
                }
                return true;
            }
            catch (Exception e)
            {
                _logger?.LogException($"Signing the detection script of {title}", e);
                SetFailure(ref notification, Enums.Causes.CodeSigningFailed, e.Message);
                return false;
            }
        }

        /// <summary>Copies the pre/post scripts and additional content of the application into the staging folder.</summary>
        private bool TryStageScriptFiles(Package application, string stagedScriptsFolder, ref Notification notification, ref IDownloader downloader)
        {
            try
            {
                Directory.CreateDirectory(stagedScriptsFolder);
                SynchronizationHelper.CopyScriptFiles(application.MatchingSearchPattern, stagedScriptsFolder, Settings.ConfigMgrCodeSigningCertificateThumbprint,
                    Settings.ConfigMgrCodeSigningCertificateStoreName, Settings.TimestampServerUrl, Settings.EnforceTimestamping, Settings.TemporaryFolderLocation,
                    Settings.SignDetectionScripts, downloader, _services.GetService<ICertificateValidationManager>(), Settings.AdditionalContentRepository, _logger);
                return true;
            }
            catch (Exception e)
            {
                _logger?.LogException($"Staging the script files of {application.Sdp.GetCleanTitle()}", e);
                SetFailure(ref notification, Enums.Causes.CopyScriptFailed, e.Message);
                return false;
            }
        }

        private static IEnumerable<string> GetAdditionalContentEntryPaths(Package application)
        {
            var pattern = application.MatchingSearchPattern;
            return (pattern.AdditionalFiles ?? new List<string>()).Concat(pattern.AdditionalFolders ?? new List<string>());
        }

        /// <summary>The staged folders and the content entries must hold no file name that the package root reserves.</summary>
        private bool TryValidateStagedContent(string title, string[] contentFolders, IEnumerable<string> entryPaths, ref Notification notification)
        {
            try
            {
                SynchronizationHelper.EnsureStagedContentHasNoReservedFiles(contentFolders, entryPaths, _logger);
                return true;
            }
            catch (ReservedPackageFileException e)
            {
                _logger?.LogError($"{title}: {e.Message}");
                SetFailure(ref notification, Enums.Causes.PackageFileCreationFailed, e.Message);
                return false;
            }
        }

        /// <summary>A per-app retention setting overrides the global one; a release is kept only for a positive range.</summary>
        private bool ShouldRetainApp(SearchPattern appInfo)
        {
            bool enabled = appInfo.EnableSccmAppRetention ?? Settings.EnableAppRetention;
            return enabled && (appInfo.SccmAppRetentionRange ?? Settings.AppRetentionRange) > 0;
        }

        /// <summary>
        /// Copies the application of the superseded release (its content goes to the "Retained Apps" folder) and
        /// returns the package id of the copy, or null when the copy failed.
        /// </summary>
        private string CopySccmApp(ref ConfigMgrAppContent release, ref Notification notification, out RetainedAppCopy retainedCopy)
        {
            retainedCopy = null;
            try
            {
                string copyPackageId = _configMgrService.CopyApplication(release.PackageId);
                if (!string.IsNullOrEmpty(copyPackageId))
                {
                    retainedCopy = new RetainedAppCopy(release.PackageId, copyPackageId);
                }
                return copyPackageId;
            }
            catch (Exception e)
            {
                _logger?.LogException($"Copying the application {release.PackageId}", e);
                notification.Cause = Enums.Causes.CopyAppFailed;
                notification.ErrorMessage = e.Message;
                return null;
            }
        }

        private void MoveToConsoleFolderByPackageID(string consoleFolder, string packageId)
        {
            if (!string.IsNullOrWhiteSpace(consoleFolder))
            {
                _configMgrService.MoveApplicationByPackageID(packageId, consoleFolder);
            }
        }

        /// <summary>Distributes the content to every distribution point, or to the configured groups.</summary>
        private void DistributePackage(string packageId, SearchPattern appInfo, Enums.PackageSource source)
        {
            _logger?.LogInformation($"Distributing {packageId} ({appInfo.Product}, {source})");
            if (Settings.DistributeToAllDPs)
            {
                _configMgrService.DistributePackageToAllDPs(packageId);
            }
            else
            {
                var groups = Settings.DpGroupList;
                _configMgrService.DistributePackageToDPGroup(packageId, ref groups);
            }
        }

        /// <summary>The ConfigMgr application for the package, or null when its title has no version or no search filter.</summary>
        private SmsApplication GetInstallableItem(ref Package application, ref string sourceFolderPath)
        {
            try
            {
                return new SmsApplication(application.Sdp.GetCleanTitle(), application.MatchingSearchPattern.SqlSearchInclude, sourceFolderPath);
            }
            catch (ArgumentException e)
            {
                _logger?.LogDebug($"No application for {application.Sdp.GetCleanTitle()}: {e.Message}");
                return null;
            }
        }

        /// <summary>
        /// Copies the package content of a cache folder (its "Extracted Files" when there are any) into the
        /// package folder, overwriting; a postponed cache's own sdp.xml and AppInfo.xml stay behind.
        /// </summary>
        private void CopyFilesToFinalDestination(DirectoryInfo destination, string sourceFolder, bool isAppPostponedFileCopy, string updateFile)
        {
            string extracted = Path.Combine(sourceFolder, "Extracted Files");
            var source = new DirectoryInfo(Directory.Exists(extracted) ? extracted : sourceFolder);
            if (!File.Exists(Path.Combine(source.FullName, updateFile)))
            {
                throw new FileNotFoundException($"The main file is missing from {source.FullName}", updateFile);
            }

            foreach (var file in source.GetFiles("*", SearchOption.AllDirectories))
            {
                string relative = file.FullName.Substring(source.FullName.Length).TrimStart(Path.DirectorySeparatorChar);
                if (isAppPostponedFileCopy && (relative.Equals("sdp.xml", StringComparison.OrdinalIgnoreCase) || relative.Equals("AppInfo.xml", StringComparison.OrdinalIgnoreCase)))
                {
                    continue;
                }
                string target = Path.Combine(destination.FullName, relative);
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                file.CopyTo(target, true);
            }
        }

        private void CopyStagedScriptFiles(string stagedScriptsFolder, string destinationFolder, bool overwrite)
        {
            if (!Directory.Exists(stagedScriptsFolder))
            {
                return;
            }
            foreach (var file in Directory.GetFiles(stagedScriptsFolder))
            {
                File.Copy(file, Path.Combine(destinationFolder, Path.GetFileName(file)), overwrite);
            }
        }

        /// <summary>Points the application's content at the folder that was moved on disk.</summary>
        private void EnsureConfigMgrUsesRenamedFolder(ContentFolderRename rename)
        {
            if (rename != null)
            {
                _configMgrService.UpdateContentPath(rename.PackageId, rename.NewPath);
            }
        }

        private void RefreshPackageSource(string packageId)
        {
            if (!_configMgrService.RefreshPackage(packageId))
            {
                _logger?.LogWarning($"The distribution points of {packageId} were not refreshed.");
            }
        }

        /// <summary>Keeps the newest retained copies up to the range and deletes the older ones.</summary>
        private void CleanUpRetainedApps(ConfigMgrProductContentResolver contentResolver, int retentionRange, bool deleteDeployments)
        {
            var expired = contentResolver.AppContents
                .Where(content => content.RetainedApp && !string.IsNullOrEmpty(content.PackageId))
                .OrderByDescending(content => content.CreationTime)
                .Skip(Math.Max(retentionRange, 0));
            foreach (var content in expired)
            {
                try
                {
                    string modelName = _configMgrService.GetApplicationModelNameFromPackageId(content.PackageId);
                    if (deleteDeployments)
                    {
                        _configMgrService.DeleteDeployments(modelName);
                    }
                    _logger?.LogInformation($"Deleting the retained application {content.PackageId}");
                    _configMgrService.DeleteApplication(modelName);
                }
                catch (Exception e)
                {
                    _logger?.LogException($"Deleting the retained application {content.PackageId}", e);
                }
            }
        }

        /// <summary>The delay of the product cached in the folder (its AppInfo.xml), else the global delay.</summary>
        private SynchronizationHelper.ConfigMgrDelayResolution ResolveDelayForPostponedFolder(string postponedFolderPath, Enums.PackageSource packageSource)
        {
            string appInfoFile = Path.Combine(postponedFolderPath, "AppInfo.xml");
            var cachedPattern = File.Exists(appInfoFile) ? new SearchPattern(appInfoFile) : null;
            return SynchronizationHelper.ResolveConfigMgrDelay(cachedPattern, packageSource, Settings.InstallableApplications,
                Settings.CustomInstallableApplications, Settings.WinGetInstallableApplications, Settings.DelayAppUpgrade);
        }

        private static void SetFailure(ref Notification notification, Enums.Causes cause, string message)
        {
            notification.Cause = cause;
            notification.ErrorMessage = message;
            notification.Status = Enums.PublishingResult.Failed;
        }
    }

    /// <summary>Names and descriptions of ConfigMgr applications from the product's settings.</summary>
    internal static class SccmSynchronizationHelper
    {
        /// <summary>The product's custom name with its tokens (%VendorName%, %Version%, …) replaced.</summary>
        public static string ApplyNamingConvention(Package package, VelverenLogger logger = null) =>
            ApplyLocalizedNamingConvention(package.MatchingSearchPattern.CustomName, package, logger);

        public static string ApplyLocalizedNamingConvention(string text, Package package, VelverenLogger logger = null)
        {
            string result = SynchronizationHelper.ReplaceTokens(package, text ?? string.Empty, false);
            logger?.LogDebug($"[{text}] becomes [{result}].");
            return result;
        }

        public static string ResolveLocalizedDescription(Package package, VelverenLogger logger = null) =>
            SynchronizationHelper.GetDescriptionFromApp(package);
    }
}
