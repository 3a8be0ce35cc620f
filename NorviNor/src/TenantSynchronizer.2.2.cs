/*
 * Handles the postponed-publishing path for Intune products within a tenant synchronization run.
 * When a product has to wait, CacheIntunePostponedBinary downloads its payload into a per-package
 * cache folder together with sdp.xml and AppInfo.xml, and reports any problem through the shared
 * Notificator. On a later run, ProcessAllPostponedIntuneBinaries walks these folders for the
 * remote feed and for each custom feed. A folder whose delay has elapsed is handed to
 * ResumePostponedIntunePackage, which publishes it over the newest matching published release. A
 * folder still waiting only produces a delay notification, and cleaning runs last. Resumption
 * reads the run's current selection in _packagesToProcess and the published-app list
 * _allPublishedPackages, while GetExtraAssignments separately compares two assignment lists.
 */
using Microsoft.Identity.Client;
using Microsoft.UpdateServices.Administration;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Auth;
using AlroRex.Exceptions;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Publishing;
using AlroRex.Publishing.Intune;
using AlroRex.Publishing.Signing;
using AlroRex.Publishing.Signing.Sidecar;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.Utilities;
using TallaLin.ServiceProviders;
using PelbeFen;
using TorriLor;
using CylaTra;
using CylaTra.Items;
using CyraTiaGraphAPI;
using TordeNia;
using TordeNia.CacheStorage;
using TordeNia.Intune;
using TordeNia.Internet;
using RallaTix_MsiReader;
using RallaTix_Usage;
using NorviNor.My.Resources;
using NorviNor.Publishing;
using Quartz;
using ScriptRunner;
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using static PelbeFen.Enums;

namespace NorviNor
{
    /// <summary>
    /// Synchronization job class for tenant-based publishing
    /// </summary>
    public partial class TenantSynchronizer : IJob
    {
        /// <summary>
        /// Downloads the product's content to the postponed-publishing cache so it can be published once its delay has elapsed.
        /// </summary>
        private async Task CacheIntunePostponedBinary(string rootSourceFolder,
                                                      Package application,
                                                      ProductType productType,
                                                      Notificator notifier)
        {
            // Both are declared outside the try so the catch blocks can delete the folder and the
            // closing block can report whatever notification was built; a null notification at the
            // end means nothing is reported.
            DirectoryInfo targetFolder = null as DirectoryInfo;
            Notification notification = null as Notification;
            // The task kind separates updates from applications in every notification this method
            // creates.
            bool isUpdate = productType == ProductType.Updates;
            var taskKind = isUpdate ? TaskKind.PublishNewUpdatesPostponedToCache : TaskKind.PublishNewApplicationPostponedToCache;

            try
            {
                // The folder path comes from the root folder, the SDP package id and the search
                // pattern's config id, and the already-postponed check below is asked with the
                // same three values.
                targetFolder = new DirectoryInfo(IntunePostponedBinaryHelper.ResolvePostponedPackageFolder (rootSourceFolder, application.Sdp.PackageId, application.MatchingSearchPattern.ConfigId));

                // Already cached for a later publish – nothing to do here.
                if (IntunePostponedBinaryHelper.IsAlreadyPostponed (rootSourceFolder, application.Sdp.PackageId, application.MatchingSearchPattern.ConfigId, _logger))
                    return;

                // Require 5 GB of free space on the path (local disk or UNC share).
                if (!CylaTra.FileSystem.HasEnoughFreespace(targetFolder.FullName, (5ul << 30)))
                {
                    // This branch creates no folder and downloads nothing; it only leaves an error
                    // notification for the closing block. The threshold 5ul << 30 is 5 ×
                    // 1,073,741,824 = 5,368,709,120 bytes.
                    _logger?.LogWarning(Resources.Warning_NotEnoughAvailableFreediskspace);
                    notification = new Notification(taskKind, application, PublishingResult.Error, Causes.NotEnoughFreeDiskSpaceAvailable, $"{Resources.Warning_NotEnoughAvailableFreediskspace} Folder: [{targetFolder}]");
                }
                else
                {
                    // Make sure the cache folder and its parents exist.
                    targetFolder.Create();

                    // GetPayloadFile receives the package by ref, so it can replace the
                    // application reference that every later line of this method uses.
                    var localFile = SynchronizationHelper.GetPayloadFile (ref application, targetFolder.FullName, _velverenCatalogService, _velverenStorageService, _cancellationToken);
                    var retrieved = _downloadMgr.RetrieveFile(localFile);

                    // Blocks until the download ends, because the Result fields read below only
                    // make sense once it has finished.
                    retrieved.WaitForCompletion();

                    // A redirected download is recorded in the run-wide Result.WebDownloads with
                    // the redirect URL.
                    if (retrieved.Result.IsRedirected)
                        Result.WebDownloads.AddUniqueItem(new WebDownload(application.MatchingSearchPattern.Vendor, application.MatchingSearchPattern.Product, new Uri(retrieved.Result.RedirectedURL), WebDownload.DownloadTarget.DownloadFile));

                    // On success the folder holds the payload, sdp.xml and AppInfo.xml.
                    // ResumePostponedIntunePackage rebuilds the package from exactly these two XML
                    // names, so a rename here must be matched there.
                    if (retrieved.Result.IsSuccessful)
                    {
                        // Only zipped content is inspected below; any other payload counts as
                        // valid without a check.
                        bool isZipped = application.Sdp.IsZippedContent();

                        // Persist the SDP so Intune publishing can resume from the cache later.
                        application.Sdp.Save(Path.Combine(targetFolder.FullName, "sdp.xml"));

                        // Persist the search pattern as AppInfo.xml.
                        XmlWriterSettings XMLsettings = new XmlWriterSettings { Encoding = Encoding.UTF8, Indent = true };
                        // FileMode.Create overwrites an AppInfo.xml left by an earlier attempt,
                        // and FileShare.None blocks other access while it is written. The writer
                        // is disposed before the stream, so the XML is flushed before the file
                        // closes.
                        using (var fs = new FileStream(path: Path.Combine(targetFolder.FullName, "AppInfo.xml"), FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                        using (XmlWriter writer = XmlWriter.Create(output: fs, settings: XMLsettings))
                            application.MatchingSearchPattern.WriteXmlFormattedPattern(writer, productType);

                        // For zipped content the archive is extracted into a disposable temporary
                        // folder under the configured temporary location, which is removed when
                        // the using block ends. ValidateZip can also set the notification through
                        // its ref parameter.
                        bool isValid;
                        if (isZipped)
                        {
                            // Validate the cached zip contents before publishing.
                            using (DisposableFolder unzipFolder = new DisposableFolder(_settings.TemporaryFolderLocation))
                                isValid = SynchronizationHelper.ValidateZip(new DirectoryInfo(unzipFolder.FullName), localFile.DestinationFile.FullName, localFile, ref notification, _logger, false);
                        }
                        else
                            isValid = true;

                        // isValid is true for every non-zipped payload, so only a zip that failed
                        // validation reaches this branch. The whole cache folder is removed so a
                        // later run does not resume from a bad archive.
                        if (isZipped && !isValid)
                        {
                            _logger?.LogError($"Failed to validate the contents of the zip file { localFile.Source }. Deleting cache folder.");
                            // A failed delete is only logged, so the error notification below is
                            // still built.
                            try { CylaTra.FileSystem.DeleteFolder(targetFolder.FullName); } catch (Exception e) { _logger?.LogException($"while deleting the cache folder {targetFolder.FullName}", e); }
                            // This replaces any notification ValidateZip set, so a failed zip is
                            // reported here with the DownloadFailedHash cause.
                            notification = new Notification(taskKind, application, PublishingResult.Error, Causes.DownloadFailedHash, $"Failed to validate the zip file { localFile.DestinationFile.Name }");
                        }
                        else
                        {
                            _logger?.LogInformation($"{ localFile.Source } has been downloaded for later publishing.");
                            // A product cached successfully is reported as delayed, not as an
                            // error. Its resume time is computed from the same root folder,
                            // package id and config id that name the cache folder.
                            SynchronizationHelper.NotifyDelayedProduct(application, notifier, 
                                IntunePostponedBinaryHelper.GetPostponedResumeTime(rootSourceFolder, application.Sdp.PackageId, application.MatchingSearchPattern.ConfigId, isUpdate, _tenant.PublishingSettings, _logger),
                                _logger);
                        }
                    }
                    else
                    {
                        // A failed download leaves no partially filled folder behind, because the
                        // delete below runs before the notification is built.
                        _logger?.LogError($"Failed to cache binary for postponed Intune { (isUpdate ? "update" : "application") }: {retrieved.Result.Cause}. {retrieved.Result.ErrorMessage}");
                        CylaTra.FileSystem.DeleteFolder(targetFolder.FullName);

                        // The notification carries the download's size, and its content source
                        // follows the download's origin: Remote maps to Remote, and every other
                        // origin maps to File.
                        notification = new Notification(taskKind, application, PublishingResult.Error, Causes.GenericError, retrieved.Result.ErrorMessage) { Size = retrieved.Result.Size };
                        notification.ChangeContentSource(retrieved.Result.ContentSource == DownloadResult.FileOrigin.Remote ? ContentSource.Remote : ContentSource.File);
                        notification.Status = PublishingResult.Error;
                        // Maps download causes to notification causes: Unauthorized becomes
                        // DownloadUnauthorized, NotFound becomes DownloadFailedFile, TransferError
                        // becomes DownloadFailedHash, and anything else becomes GenericError.
                        if (retrieved.Result.Cause == DownloadResult.Causes.Unauthorized)
                            notification.Cause = Causes.DownloadUnauthorized;
                        else if (retrieved.Result.Cause == DownloadResult.Causes.NotFound)
                            notification.Cause = Causes.DownloadFailedFile;
                        else if (retrieved.Result.Cause == DownloadResult.Causes.TransferError)
                            notification.Cause = Causes.DownloadFailedHash;
                        else
                            notification.Cause = Causes.GenericError;
                    }
                }
            }
            catch (CustomAppContentMissingException ex)
            {
                // AB#54210 — the configured cloud source file for this custom app/update no longer exists.
                _logger?.LogWarning($"Skipping caching of postponed Intune {(isUpdate ? "update" : "application")} {application.Sdp.GetCleanTitle()} because its cloud source file is missing. Repair (re-upload) this custom app in the RallaTix cloud portal, then run another sync");
                // The server detail goes only to the debug log, while the warning above tells the
                // operator to re-upload the custom app.
                _logger?.LogDebug($"AB#54210 custom app '{ex.ProductName}' (product {ex.ProductId}) content-missing server detail: {ex.ServerDetail}");
                // The null check covers an exception thrown before the folder path was resolved,
                // and delete failures are swallowed so the notification below is still created.
                try { if (targetFolder != null) CylaTra.FileSystem.DeleteFolder(targetFolder.FullName); } catch { }
                // The exception message becomes the notification text with the
                // CustomAppContentNotFound cause.
                notification = new Notification(taskKind, application, PublishingResult.Error, Causes.CustomAppContentNotFound, ex.Message);
            }
            catch (Exception e)
            {
                // This catch creates no notification, so the notifier only receives one if it was
                // set before the exception. The silent delete is a best effort.
                _logger?.LogException($"while caching postponed binary for Intune {(isUpdate ? "update" : "application")} {application.Sdp.PackageId}", e);
                try { CylaTra.FileSystem.DeleteFolder(targetFolder.FullName); } catch { }
            }

            // Only add a notification when the cache step was problematic.
            if (notification != null)
            {
                // Every reported notification is stamped with the tenant's friendly name and id
                // before it reaches the shared notifier.
                notification.TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName;
                notification.TenantId = _tenant.Id;
                notifier.AddNotification(notification);
            }
        }

        /// <summary>
        /// Returns the work list that matches the product type and feed origin for this tenant run.
        /// AB#54523: <see cref="PackageSource.Remote"/> → standard Intune packages; any other source → custom packages.
        /// </summary>
        private List<Package> GetPackagesToProcessList(bool isUpdate, PackageSource source)
        {
            // Picks one of four lists. For example, isUpdate true with the Remote source gives
            // UpdatesToPublish, and isUpdate false with any other source gives
            // CustomApplicationsToPublish.
            if (isUpdate)
                return source == PackageSource.Remote
                    ? _packagesToProcess.UpdatesToPublish
                    : _packagesToProcess.CustomUpdatesToPublish;

            return source == PackageSource.Remote
                ? _packagesToProcess.ApplicationsToPublish
                : _packagesToProcess.CustomApplicationsToPublish;
        }

        /// <summary>
        /// Walks the cached SDP's SupersededPackages list and returns the most recently
        /// created match across the supplied published-app corpus, together with all matches.
        /// </summary>
        private Tuple<Win32LoBApp, List<Win32LoBApp>> FindLatestPublishedForSupersedence(IList<Guid> supersededPackageIds, List<Win32LoBApp> alreadyPublished, PackageSource source, bool isUpdate, System.Guid? configId)
        {
            // A null latestPublished tells the caller no published release matched, and the caller
            // then drops the cached folder instead of publishing.
            Win32LoBApp latestPublished = null;
            List<Win32LoBApp> supersededItems = new List<Win32LoBApp>();

            // A null or empty superseded list skips the scan entirely and returns (null, empty
            // list).
            if (supersededPackageIds != null && supersededPackageIds.Count > 0)
            {
                foreach (Win32LoBApp obj in alreadyPublished)
                {
                    try
                    {
                        // The id is read from the published app's notes with the extractor for the
                        // same kind and feed. An app whose notes give no id is skipped.
                        string publishedGuid;
                        if (isUpdate)
                            publishedGuid = (source == PackageSource.Remote)
                                ? IntuneSynchronizationHelper.ExtractFirstUpdateGuid(obj.notes, _logger)
                                : IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(obj.notes, _logger);
                        else
                            publishedGuid = (source == PackageSource.Remote)
                                ? IntuneSynchronizationHelper.ExtractFirstAppGuid(obj.notes, _logger)
                                : IntuneSynchronizationHelper.ExtractFirstCustomAppGuid(obj.notes, _logger);

                        if (string.IsNullOrEmpty(publishedGuid)) continue;

                        // The Guid constructor throws on text that is not a valid GUID; the catch
                        // below logs it and moves on to the next published app.
                        Guid publishedGuidInNotes = new Guid(publishedGuid);

                        foreach (Guid supersededPackageId in supersededPackageIds)
                        {
                            // The config id is passed along so a match can also depend on the
                            // search pattern's configuration.
                            if (IntuneConfigurationIdentityResolver.IsSupersededMatch(supersededPackageId, configId, publishedGuidInNotes))
                            {
                                // The inner loop breaks on the first matching id, so each
                                // published app is added at most once. latestPublished moves only
                                // to a strictly later createdDateTime. For example, if matches are
                                // created at T1, then T3, then T2 (T1 < T2 < T3), all three are
                                // listed, T3 ends as latest, and with equal times the earlier one
                                // seen is kept.
                                supersededItems.Add(obj);
                                if (latestPublished != null && DateTime.Compare(obj.createdDateTime, latestPublished.createdDateTime) <= 0)
                                    break;

                                latestPublished = obj;
                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure on one published app is logged and the scan continues with the
                        // rest.
                        _logger?.LogException($"while searching for a previous release of {obj.displayName}", ex);
                    }
                }
            }

            return Tuple.Create(latestPublished, supersededItems);
        }

        /// <summary>
        /// Publishes a product whose Intune content was previously downloaded to the cache (postponed delay elapsed).
        /// </summary>
        private async Task ResumePostponedIntunePackage(DirectoryInfo cachedFolder, bool isUpdate, PackageSource source, Notificator notifier)
        {
            // The package is rebuilt from the two XML files written by CacheIntunePostponedBinary.
            // These lines run before the try, so a missing or unreadable file throws to the
            // caller, where ProcessPostponedIntuneBinaries catches it for that folder.
            SearchPattern cachedPattern  = new SearchPattern(System.IO.Path.Combine (cachedFolder.FullName, "AppInfo.xml"));
            var           cachedSdp      = new SoftwareDistributionPackage(System.IO.Path.Combine(cachedFolder.FullName, "sdp.xml"));
            Package       cachedPackage  = new Package (cachedSdp, cachedPattern, source);

            ProductFlags tmpFlags;
            bool isVersionUpdateListed;
            bool isZipped;
            string intunePackageFileNameOnDisk;
            FileInfo intunePackageMainFile;
            ProductType productType = isUpdate ? ProductType.Updates : ProductType.Applications;
            var productKind = isUpdate ? "update" : "application";

            isZipped = cachedSdp.IsZippedContent();
            // The payload on disk is the zip file name for zipped content and the main file name
            // otherwise, and both are looked up inside the cache folder.
            intunePackageFileNameOnDisk = isZipped ? cachedSdp.GetZipFile() : cachedSdp.GetMainFile();
            intunePackageMainFile = new FileInfo(Path.Combine(cachedFolder.FullName, intunePackageFileNameOnDisk));

            try
            {
                // Without a ProductId the cached product cannot be matched to this run's
                // selection, so it returns and the folder is not deleted here.
                if (!cachedPattern.ProductId.HasValue)
                {
                    _logger?.LogWarning($"Skipping resumption of the postponed Intune {productKind} in {cachedFolder.FullName} because the cached search pattern has no ProductId.");
                    return;
                }

                List<Package> patterns = GetPackagesToProcessList(isUpdate, source);
                // Only a product still selected in this run's work list for the same kind and feed
                // is resumed. Otherwise the method returns and leaves the folder on disk.
                isVersionUpdateListed = patterns != null && patterns.Any(p => p.MatchingSearchPattern.ProductId.Equals(cachedPattern.ProductId));

                if (!isVersionUpdateListed)
                {
                    _logger?.LogWarning($"Unable to find {cachedPattern.Product} [{cachedPattern.ProductId}] in the list of currently selected products. The cached, postponed binary will not be processed at this time.");
                    return;
                }

                // The flags are looked up by product type, feed, product id, tenant and config id.
                tmpFlags = _coreSettingsService.GetProductFlags(productType, source, cachedPattern.ProductId.Value, _tenant.Id, cachedPattern.ConfigId);
                // The feature check is awaited synchronously, and pausing takes effect only when
                // this feature is enabled.
                bool isPauseFeatureEnabled = _featureManagerService.GetFeatureEnablement(FeatureFlags.ProductPause).GetAwaiter().GetResult();
                // A paused product is reported with the from-cache task kind. It then returns,
                // leaving the cached folder in place for a later run.
                if (tmpFlags.IsPaused && isPauseFeatureEnabled)
                {
                    // Notify that the product is paused
                    SynchronizationHelper.NotifyPausedProduct(
                        cachedPackage,
                        tmpFlags.PauseFlag,
                        notifier,
                        _tenant.AuthenticationSettings.FriendlyName,
                        _tenant.Id,
                        isUpdate ? TaskKind.PublishNewUpdatePostponedFromCache : TaskKind.PublishNewApplicationPostponedFromCache,
                        _logger);
                    return;
                }
                else if (tmpFlags.PauseExpired)
                {   // Clean up obsolete pause flags
                    // The flags are re-read only if clearing the expired pause flag succeeded, so
                    // the publish below sees the current state.
                    if (_coreSettingsService.UpdatePauseFlag(tmpFlags.PauseFlag))
                        tmpFlags = _coreSettingsService.GetProductFlags(productType, source, cachedPattern.ProductId.Value, _tenant.Id, cachedPattern.ConfigId);
                }

                // The published apps are narrowed to the same kind and feed, so supersedence only
                // matches releases of the same kind.
                List<Win32LoBApp> alreadyPublished = isUpdate
                    ? (source == PackageSource.Remote ? IntuneSynchronizationHelper.FilterUpdates(_allPublishedPackages) : IntuneSynchronizationHelper.FilterCustomUpdates(_allPublishedPackages))
                    : (source == PackageSource.Remote ? IntuneSynchronizationHelper.FilterApplications(_allPublishedPackages) : IntuneSynchronizationHelper.FilterCustomApplications(_allPublishedPackages));

                // Walk the cached SDP's SupersededPackages list and pick the most recently published
                // release among the matches.
                var supersedence = FindLatestPublishedForSupersedence(cachedSdp.SupersededPackages, alreadyPublished, source, isUpdate, cachedPattern.ConfigId);
                Win32LoBApp latestPublished = supersedence.Item1;
                List<Win32LoBApp> supersededItems = supersedence.Item2;

                // Proceed with update only once we know we can supersede something on Intune (AB#53040).
                if (latestPublished != null)
                {
                    // Publishing goes ahead only when there is a previous release to supersede.
                    // The chosen update routine gets that release and the cached payload file.
                    _logger?.LogInformation($"Resuming postponed Intune {productKind}: {cachedSdp.Title} [{cachedSdp.PackageId}]");

                    // The four routes follow the same split as the work lists: update or
                    // application, and remote or custom feed.
                    if (isUpdate)
                    {
                        if (source == PackageSource.Remote)
                            await UpdateIntuneUpdate (cachedPackage, tmpFlags, latestPublished, notifier, intunePackageMainFile).ConfigureAwait(false);
                        else
                            await UpdateIntuneCustomUpdate (cachedPackage, tmpFlags, latestPublished, notifier, intunePackageMainFile).ConfigureAwait(false);
                    }
                    else
                    {
                        if (source == PackageSource.Remote)
                            await UpdateIntuneApplication (_intuneService, cachedPackage, tmpFlags, latestPublished, notifier, intunePackageMainFile).ConfigureAwait(false);
                        else
                            await UpdateIntuneCustomApplication (_intuneService, cachedPackage, tmpFlags, latestPublished, notifier, intunePackageMainFile).ConfigureAwait(false);
                    }

                    // Delete superseded applications
                    PublishingOptions options = cachedPattern.PublishingOptionsOverride ?? _tenant.PublishingSettings;

                    // The options come from the search pattern's override when one exists, or else
                    // from the tenant. Superseded releases are deleted only when deletion is on
                    // for this kind, the retention range is zero or more, and the publish
                    // succeeded.
                    if (isUpdate)
                    {
                        if (options.DeleteUpdates && options.UpdateRetentionRange >= 0 && cachedPackage.SuccessfullyPublished)
                        {
                            // ResolveSupersededAppsToDelete picks from the superseded matches
                            // using the retention range and the id of the latest published
                            // release.
                            int retentionRange = Convert.ToInt32(options.UpdateRetentionRange);
                            List<Win32LoBApp> appsToDelete = ResolveSupersededAppsToDelete(retentionRange, supersededItems, latestPublished.id, cachedSdp.Title, ProductType.Updates, _logger);
                            await DeleteSupersededApps(appsToDelete).ConfigureAwait(false);
                        }
                    }
                    else
                    {
                        if (options.DeleteApplications && options.ApplicationRetentionRange >= 0 && cachedPackage.SuccessfullyPublished)
                        {
                            int retentionRange = Convert.ToInt32(options.ApplicationRetentionRange);
                            List<Win32LoBApp> appsToDelete = ResolveSupersededAppsToDelete(retentionRange, supersededItems, latestPublished.id, cachedSdp.Title, ProductType.Applications, _logger);
                            await DeleteSupersededApps(appsToDelete).ConfigureAwait(false);
                        }
                    }

                    // The folder is removed after the publish attempt whether it succeeded or not.
                    // An exception anywhere above skips this delete and leaves the folder for the
                    // next run.
                    FileSystem.DeleteFolder(cachedFolder.FullName);
                }
                else
                {
                    // Without a previous release to supersede, the cached product is dropped and
                    // its folder deleted, so it is not retried.
                    _logger?.LogWarning($"The Intune {productKind} being resumed could not be matched to a previously published release based on the supersedence chain for [PackageId: {cachedSdp.PackageId}]. The cache folder will be deleted.");
                    FileSystem.DeleteFolder(cachedFolder.FullName);
                }
            }
            catch (Exception e)
            {
                _logger?.LogException($"while resuming a postponed Intune {productKind} from {cachedFolder.FullName}", e);
            }
        }

        /// <summary>
        /// Walks the cached, postponed Intune binaries for the given product type/source and resumes publishing
        /// any folder whose delay has elapsed, while notifying about any still-delayed ones.
        /// </summary>
        private async Task ProcessPostponedIntuneBinaries(bool isUpdate, PackageSource source, Notificator notifier)
        {
            // Each feed, product kind and tenant has its own root folder of cached products.
            string rootFolder = IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(source, isUpdate, _tenant.Id);

            try
            {
                DirectoryInfo cachedFiles = new DirectoryInfo(rootFolder);

                if (!cachedFiles.Exists) return;

                // Cached products are stored in GUID-named folders.
                DirectoryInfo[] directories = cachedFiles.GetDirectories("*-*-*-*-*", SearchOption.TopDirectoryOnly);

                if (directories.Length == 0) return;

                var productKind = isUpdate ? "update" : "application";

                _logger?.LogDebug($"There are {directories.Length} cached, postponed Intune {productKind} folder(s) to evaluate for {source}.");

                // Pinning now to 23:59:59 today counts the delay in whole calendar days. For
                // example, a folder created at 08:00 with a delay of 1 waits through its first
                // day, since 08:00 the next day is after 23:59:59 today. It is resumed on the next
                // day's run.
                DateTime now = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 59);

                foreach (DirectoryInfo childFolder in directories)
                {
                    try
                    {
                        // A delay of zero or less resumes the folder right away, whatever its
                        // creation time.
                        int effectiveDelay = IntunePostponedBinaryHelper.GetEffectiveDelayForPostponedFolder(childFolder.FullName, isUpdate, _tenant.PublishingSettings, _logger);

                        // Elapsed delay (or none) → resume publishing for this cached product.
                        if (effectiveDelay <= 0 || DateTime.Compare(childFolder.CreationTime.AddDays(effectiveDelay), now) <= 0)
                        {
                            await ResumePostponedIntunePackage(childFolder, isUpdate, source, notifier).ConfigureAwait(false);
                        }
                        else // Delay not elapsed → just notify.
                        {
                            // A folder still waiting is read only to build the delay notification,
                            // and is otherwise left untouched.
                            SearchPattern tmpPattern = new SearchPattern(System.IO.Path.Combine(childFolder.FullName, "AppInfo.xml"));
                            var tmpProduct = new SoftwareDistributionPackage(System.IO.Path.Combine(childFolder.FullName, "sdp.xml"));
                            Package tmpPackage = new Package(tmpProduct, tmpPattern, source);

                            SynchronizationHelper.NotifyDelayedProduct(
                                tmpPackage,
                                notifier,
                                IntunePostponedBinaryHelper.GetPostponedResumeTime(rootFolder, tmpProduct.PackageId, tmpPattern.ConfigId, isUpdate, _tenant.PublishingSettings, _logger),
                                _logger);
                        }
                    }
                    catch (Exception e)
                    {
                        // Each folder has its own catch, so a failure in one folder does not stop
                        // the others from being evaluated.
                        _logger?.LogException($"while processing a cached, postponed Intune {productKind} in {childFolder.FullName}", e);
                    }
                }
            }
            catch (Exception e)
            {
                _logger?.LogException($"while processing cached, postponed Intune {(isUpdate ? "update" : "application")} binaries", e);
            }
        }

        /// <summary>
        /// Resumes or notifies about, and then cleans up, Intune binaries cached for postponed publishing, for the remote feed and
        /// for every per-tenant custom feed when applications and/or updates publishing is enabled.
        /// </summary>
        private async Task ProcessAllPostponedIntuneBinaries(Notificator notifier)
        {
            // All processing passes for applications and updates, across the remote feed and every
            // custom feed, run before any cleaning starts.
            if (_tenant.EnableApplicationsPublishing)
            {
                await ProcessPostponedIntuneBinaries(isUpdate: false, source: PackageSource.Remote, notifier).ConfigureAwait(false);
                foreach (var feed in CustomPipelineFeeds)
                    await ProcessPostponedIntuneBinaries(isUpdate: false, source: feed, notifier).ConfigureAwait(false);
            }

            if (_tenant.EnableUpdatesPublishing)
            {
                await ProcessPostponedIntuneBinaries(isUpdate: true, source: PackageSource.Remote, notifier).ConfigureAwait(false);
                foreach (var feed in CustomPipelineFeeds)
                    await ProcessPostponedIntuneBinaries(isUpdate: true, source: feed, notifier).ConfigureAwait(false);
            }

            // Cleaning repeats the same feed and kind combinations as the processing passes, each
            // on its own root folder.
            if (_tenant.EnableApplicationsPublishing)
            {
                IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(
                    IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(PackageSource.Remote, isUpdate: false, _tenant.Id),
                    isUpdate: false,
                    _tenant.PublishingSettings,
                    _logger);
                foreach (var feed in CustomPipelineFeeds)
                    IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(
                        IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(feed, isUpdate: false, _tenant.Id),
                        isUpdate: false,
                        _tenant.PublishingSettings,
                        _logger);
            }

            if (_tenant.EnableUpdatesPublishing)
            {
                IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(
                    IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(PackageSource.Remote, isUpdate: true, _tenant.Id),
                    isUpdate: true,
                    _tenant.PublishingSettings,
                    _logger);
                foreach (var feed in CustomPipelineFeeds)
                    IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(
                        IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(feed, isUpdate: true, _tenant.Id),
                        isUpdate: true,
                        _tenant.PublishingSettings,
                        _logger);
            }
        }

        /// <summary>
        /// Returns the assignments from firstAssignmentList that have no SameAs counterpart in
        /// secondAssignmentList. For example, if the first list holds groups A and B and the second
        /// holds only A, the result contains B.
        /// </summary>
        private MobileAppAssignmentCollection GetExtraAssignments(List<MobileAppAssignment> firstAssignmentList, MobileAppAssignmentCollection secondAssignmentList)
        {
            MobileAppAssignmentCollection extraItemsCollection = new MobileAppAssignmentCollection();
            foreach (var item in firstAssignmentList)
            {
                bool matched = false;
                try
                {
                    foreach (var item1 in secondAssignmentList.Items)
                    {
                        // The first SameAs match is enough to treat the item as present.
                        if (item.SameAs(item1))
                        {
                            matched = true;
                            break;
                        }
                    }

                    if (!matched)
                    {
                        _logger?.LogInformation($"An assignment has been found in the previous release that is not in the settings [GroupId:{item.target.groupId} Intent:{item.intent}]");
                        extraItemsCollection.Items.Add(item);
                    }
                }
                catch (Exception ex)
                {                    
                    // A failure while checking one item is logged, and that item is left out of
                    // the result.
                    _logger?.LogException($"while searching customer made assignments", ex);
                }
            }

            // The collection is empty when every item matched or when firstAssignmentList is
            // empty.
            return extraItemsCollection;
        }
    }
}
