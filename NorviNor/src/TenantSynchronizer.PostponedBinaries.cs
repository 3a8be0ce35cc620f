/*
 * Caches installer binaries for Intune apps and updates whose publishing is postponed, then
 * resumes them on later runs once their delay has passed. CacheIntunePostponedBinary downloads the
 * payload into a per-package folder and writes sdp.xml and AppInfo.xml beside it.
 * ResumePostponedIntunePackage rebuilds a Package from those two files and publishes it against
 * the newest matching release found by FindLatestPublishedForSupersedence.
 * ProcessAllPostponedIntuneBinaries scans every enabled kind and source through
 * ProcessPostponedIntuneBinaries, then cleans the same folders. Results flow to the shared
 * Notificator, and the tenant, selected-package lists and published-app list are read from
 * instance state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using Microsoft.UpdateServices.Administration;
using AlroRex.Exceptions;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using PelbeFen;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Internet;
using NorviNor.My.Resources;
using NorviNor.Publishing;
using velveren.Logger;
using velveren.Logger.Extensions;
using Quartz;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        /// <summary>
        /// Success is reported as a delayed-product notice rather than a Notification. Failures
        /// build one Notification, which is stamped with tenant details and queued at the end. A
        /// package that is already postponed is skipped silently, with no download and no
        /// notification.
        /// </summary>
        private async Task CacheIntunePostponedBinary(
            string rootSourceFolder,
            Package application,
            Enums.ProductType productType,
            Notificator notifier)
        {
            // Declared outside the try so both catch blocks can remove a partially created cache
            // folder.
            DirectoryInfo cacheFolder = null;
            // Stays null on every path that should not queue a notification, which is what the
            // check at the end of the method relies on.
            Notification notification = null;
            bool isUpdate = productType == Enums.ProductType.IntuneUpdate;
            Enums.TaskKind taskKind = isUpdate ? Enums.TaskKind.PackageDelayed : Enums.TaskKind.PackageDelayed;

            try
            {
                // The folder is keyed by root, package id and config id, the same triple passed to
                // IsAlreadyPostponed and GetPostponedResumeTime, so all three refer to one cache
                // entry.
                cacheFolder = new DirectoryInfo(IntunePostponedBinaryHelper.ResolvePostponedPackageFolder(rootSourceFolder, application.Sdp.PackageId, application.MatchingSearchPattern.ConfigId));

                if (!IntunePostponedBinaryHelper.IsAlreadyPostponed(rootSourceFolder, application.Sdp.PackageId, application.MatchingSearchPattern.ConfigId, _logger))
                {
                    // At least 5 GB must be free before caching the binary
                    if (FileSystem.HasEnoughFreespace(cacheFolder.FullName, 5368709120UL))
                    {
                        cacheFolder.Create();

                        // application is passed by ref, so the helper can replace it, and every
                        // later line reads the possibly replaced package.
                        PayloadFile payload = SynchronizationHelper.GetPayloadFile(ref application, cacheFolder.FullName, _velverenCatalogService, _velverenStorageService, _cancellationToken);
                        DownloadJob downloadJob = _downloadMgr.RetrieveFile(payload);
                        // The download is waited on synchronously, so the code below always sees a
                        // finished Result.
                        downloadJob.WaitForCompletion();

                        // A redirect is recorded even if the download then fails, because this
                        // check runs before the success test; AddUniqueItem keeps repeated runs
                        // from adding duplicates.
                        if (downloadJob.Result.IsRedirected)
                        {
                            Result.WebDownloads.AddUniqueItem(new WebDownload(
                                application.MatchingSearchPattern.Vendor,
                                application.MatchingSearchPattern.Product,
                                new Uri(downloadJob.Result.RedirectedURL),
                                WebDownload.DownloadTarget.Binary));
                        }

                        if (downloadJob.Result.IsSuccessful)
                        {
                            bool isZipped = application.Sdp.IsZippedContent();
                            // These two files are the whole record of the postponed package:
                            // ResumePostponedIntunePackage and ProcessPostponedIntuneBinaries
                            // rebuild the Package from sdp.xml and AppInfo.xml alone.
                            application.Sdp.Save(Path.Combine(cacheFolder.FullName, "sdp.xml"));

                            var writerSettings = new XmlWriterSettings { Encoding = Encoding.UTF8, Indent = true };
                            // FileMode.Create overwrites any AppInfo.xml left from an earlier
                            // attempt in the same folder.
                            using (var stream = new FileStream(Path.Combine(cacheFolder.FullName, "AppInfo.xml"), FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                            using (var writer = XmlWriter.Create(stream, writerSettings))
                            {
                                application.MatchingSearchPattern.WriteXmlFormattedPattern(writer, productType);
                            }

                            bool zipIsValid;
                            if (isZipped)
                            {
                                // The temporary folder exists only while the zip is validated, and
                                // the using block disposes of it straight afterwards.
                                using (var tempFolder = new DisposableFolder(_settings.TemporaryFolderLocation))
                                {
                                    // notification is passed by ref, so the validator can set it;
                                    // on the invalid branch below it is replaced by the
                                    // zip-failure notice.
                                    zipIsValid = SynchronizationHelper.ValidateZip(new DirectoryInfo(tempFolder.FullName), payload.DestinationFile.FullName, payload, ref notification, _logger, false);
                                }
                            }
                            else
                            {
                                // Non-zipped content has nothing to validate and counts as valid,
                                // so the failure branch below is reached only for a zip that
                                // failed validation.
                                zipIsValid = true;
                            }

                            if (isZipped && !zipIsValid)
                            {
                                _logger?.LogError($"Failed to validate the contents of the zip file {payload.Source}. Deleting cache folder.");

                                // The delete is wrapped separately so that a failure to remove the
                                // folder still lets the failure notification be built.
                                try
                                {
                                    FileSystem.DeleteFolder(cacheFolder.FullName);
                                }
                                catch (Exception deleteEx)
                                {
                                    _logger?.LogException("while deleting the cache folder " + cacheFolder.FullName, deleteEx);
                                }

                                notification = new Notification(taskKind, application, Enums.PublishingResult.Failed, Enums.Causes.Other, "Failed to validate the zip file " + payload.DestinationFile.Name);
                            }
                            else
                            {
                                _logger?.LogInformation($"{payload.Source} has been downloaded for later publishing.");

                                // The resume time is computed from the same folder key used at the
                                // top of the method, so the delayed notice matches the moment
                                // ProcessPostponedIntuneBinaries will pick the folder up.
                                SynchronizationHelper.NotifyDelayedProduct(
                                    application,
                                    notifier,
                                    IntunePostponedBinaryHelper.GetPostponedResumeTime(rootSourceFolder, application.Sdp.PackageId, application.MatchingSearchPattern.ConfigId, isUpdate, _tenant.PublishingSettings, _logger),
                                    _logger);
                            }
                        }
                        else
                        {
                            _logger?.LogError($"Failed to cache binary for postponed Intune {(isUpdate ? "update" : "application")}: {downloadJob.Result.Cause}. {downloadJob.Result.ErrorMessage}");

                            // The folder is deleted so a failed download leaves no entry that
                            // would count as already postponed on the next run.
                            FileSystem.DeleteFolder(cacheFolder.FullName);

                            notification = new Notification(taskKind, application, Enums.PublishingResult.Failed, Enums.Causes.DownloadFailed, downloadJob.Result.ErrorMessage)
                            {
                                Size = downloadJob.Result.Size
                            };
                            // Only FileOrigin.Online maps to Online; every other origin is
                            // reported as Local.
                            notification.ChangeContentSource(downloadJob.Result.ContentSource == DownloadResult.FileOrigin.Online
                                ? Enums.ContentSource.Online
                                : Enums.ContentSource.Local);
                            notification.Status = Enums.PublishingResult.Failed;

                            // Refines the cause given to the constructor. For example,
                            // DigestsMismatch becomes DigestFailed, while any cause without its
                            // own case keeps DownloadFailed.
                            switch (downloadJob.Result.Cause)
                            {
                                case DownloadResult.Causes.LocalFileMissing:
                                    notification.Cause = Enums.Causes.LocalFileMissing;
                                    break;
                                case DownloadResult.Causes.DigestsMismatch:
                                    notification.Cause = Enums.Causes.DigestFailed;
                                    break;
                                case DownloadResult.Causes.Other:
                                    notification.Cause = Enums.Causes.Other;
                                    break;
                                default:
                                    notification.Cause = Enums.Causes.DownloadFailed;
                                    break;
                            }
                        }
                    }
                    else
                    {
                        _logger?.LogWarning(Resources.Warning_NotEnoughAvailableFreediskspace);

                        // No folder has been created at this point, so nothing needs cleaning up;
                        // the folder path is added to the message for diagnosis.
                        notification = new Notification(taskKind, application, Enums.PublishingResult.Failed, Enums.Causes.LowDiskSpace, $"{Resources.Warning_NotEnoughAvailableFreediskspace} Folder: [{cacheFolder}]");
                    }
                }
            }
            catch (CustomAppContentMissingException contentMissingEx)
            {
                // This exception is handled on its own so it gets a dedicated CloudContentMissing
                // cause instead of the generic logging below.
                _logger?.LogWarning("Skipping caching of postponed Intune " + (isUpdate ? "update" : "application") + " " + application.Sdp.GetCleanTitle() + " because its cloud source file is missing. Repair (re-upload) this custom app in the RallaTix cloud portal, then run another sync");
                _logger?.LogDebug($"AB#54210 custom app '{contentMissingEx.ProductName}' (product {contentMissingEx.ProductId}) content-missing server detail: {contentMissingEx.ServerDetail}");

                // Any failure to delete is swallowed so that the notification below is still
                // queued.
                try
                {
                    if (cacheFolder != null)
                    {
                        FileSystem.DeleteFolder(cacheFolder.FullName);
                    }
                }
                catch
                {
                }

                notification = new Notification(taskKind, application, Enums.PublishingResult.Failed, Enums.Causes.CloudContentMissing, contentMissingEx.Message);
            }
            catch (Exception ex)
            {
                // The general catch builds no notification of its own; only one already built
                // before the exception reaches the notifier.
                _logger?.LogException($"while caching postponed binary for Intune {(isUpdate ? "update" : "application")} {application.Sdp.PackageId}", ex);

                try
                {
                    if (cacheFolder != null)
                    {
                        FileSystem.DeleteFolder(cacheFolder.FullName);
                    }
                }
                catch
                {
                }
            }

            // Tenant name and id are stamped here, once, for every failure path rather than at
            // each place a Notification is built.
            if (notification != null)
            {
                notification.TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName;
                notification.TenantId = _tenant.Id;
                notifier.AddNotification(notification);
            }
        }

        /// <summary>
        /// Picks which selection list a postponed package must appear in to be resumed. Any source
        /// other than VELVEREN maps to the custom lists, so every custom feed shares one list per
        /// kind.
        /// </summary>
        private List<Package> GetPackagesToProcessList(bool isUpdate, Enums.PackageSource source)
        {
            if (isUpdate)
            {
                return source != Enums.PackageSource.VELVEREN
                    ? _packagesToProcess.CustomUpdatesToPublish
                    : _packagesToProcess.UpdatesToPublish;
            }

            return source != Enums.PackageSource.VELVEREN
                ? _packagesToProcess.CustomApplicationsToPublish
                : _packagesToProcess.ApplicationsToPublish;
        }

        /// <summary>
        /// Returns the newest matching release and every release that matched. For ids {S1} and
        /// published apps A (created Monday) and B (created Tuesday), both matching S1, the result
        /// is (B, [A, B]). A null or empty id list gives (null, empty list).
        /// </summary>
        private Tuple<Win32LoBApp, List<Win32LoBApp>> FindLatestPublishedForSupersedence(
            IList<Guid> supersededPackageIds,
            List<Win32LoBApp> alreadyPublished,
            Enums.PackageSource source,
            bool isUpdate,
            Guid? configId)
        {
            Win32LoBApp latestPublished = null;
            var supersededItems = new List<Win32LoBApp>();

            if (supersededPackageIds != null && supersededPackageIds.Count > 0)
            {
                foreach (var published in alreadyPublished)
                {
                    try
                    {
                        // The package GUID is read from the notes of the published app, using the
                        // extractor for the kind and source being resumed.
                        string packageGuid;
                        if (isUpdate)
                        {
                            packageGuid = source == Enums.PackageSource.VELVEREN
                                ? IntuneSynchronizationHelper.ExtractFirstUpdateGuid(published.notes, _logger)
                                : IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(published.notes, _logger);
                        }
                        else
                        {
                            packageGuid = source == Enums.PackageSource.VELVEREN
                                ? IntuneSynchronizationHelper.ExtractFirstAppGuid(published.notes, _logger)
                                : IntuneSynchronizationHelper.ExtractFirstCustomAppGuid(published.notes, _logger);
                        }

                        // Published apps whose notes yield no GUID cannot be linked to a package
                        // and are skipped.
                        if (string.IsNullOrEmpty(packageGuid))
                            continue;

                        // A malformed GUID string throws here; the catch below logs it and moves
                        // on to the next published app.
                        var publishedId = new Guid(packageGuid);

                        foreach (var supersededId in supersededPackageIds)
                        {
                            // The config id takes part in the match, so releases of the same
                            // package published under another configuration are not treated as
                            // superseded.
                            if (IntuneConfigurationIdentityResolver.IsSupersededMatch(supersededId, configId, publishedId))
                            {
                                supersededItems.Add(published);

                                // Keep the most recently created release as the latest one
                                if (latestPublished == null || DateTime.Compare(published.createdDateTime, latestPublished.createdDateTime) > 0)
                                {
                                    latestPublished = published;
                                }

                                // Stops at the first matching id, so each published app is added
                                // to supersededItems at most once.
                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while searching for a previous release of " + published.displayName, ex);
                    }
                }
            }

            return Tuple.Create(latestPublished, supersededItems);
        }

        /// <summary>
        /// Leaves the cache folder in place when it returns early: for no ProductId, a product that
        /// is not selected, a paused product, or an exception, so the folder is looked at again on
        /// a later run. Only a publish attempt or a failed supersedence match deletes it.
        /// </summary>
        private async Task ResumePostponedIntunePackage(
            DirectoryInfo cachedFolder,
            bool isUpdate,
            Enums.PackageSource source,
            Notificator notifier)
        {
            // These reads are outside the try, so a missing or unreadable AppInfo.xml or sdp.xml
            // throws to ProcessPostponedIntuneBinaries, which logs it for that folder and carries
            // on.
            var pattern = new SearchPattern(Path.Combine(cachedFolder.FullName, "AppInfo.xml"));
            var sdp = new SoftwareDistributionPackage(Path.Combine(cachedFolder.FullName, "sdp.xml"));
            var cachedPackage = new Package(sdp, pattern, source);

            // The cached file name follows the package content: the zip file for zipped content,
            // otherwise the main file.
            string mainFileName = sdp.IsZippedContent() ? sdp.GetZipFile() : sdp.GetMainFile();
            var cachedFile = new FileInfo(Path.Combine(cachedFolder.FullName, mainFileName));
            Enums.ProductType productType = isUpdate ? Enums.ProductType.IntuneUpdate : Enums.ProductType.IntuneApp;
            string productKind = isUpdate ? "update" : "application";

            try
            {
                if (!pattern.ProductId.HasValue)
                {
                    _logger?.LogWarning("Skipping resumption of the postponed Intune " + productKind + " in " + cachedFolder.FullName + " because the cached search pattern has no ProductId.");
                    return;
                }

                var packagesToProcess = GetPackagesToProcessList(isUpdate, source);
                // Matches on ProductId alone; a null list counts as not selected.
                bool isSelected = packagesToProcess != null && packagesToProcess.Any(p => p.MatchingSearchPattern.ProductId.Equals(pattern.ProductId));

                if (!isSelected)
                {
                    _logger?.LogWarning($"Unable to find {pattern.Product} [{pattern.ProductId}] in the list of currently selected products. The cached, postponed binary will not be processed at this time.");
                    return;
                }

                ProductFlags productFlags = _coreSettingsService.GetProductFlags(productType, source, pattern.ProductId.Value, _tenant.Id, pattern.ConfigId);
                bool pauseFeatureEnabled = _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowPausePublishing).GetAwaiter().GetResult();

                // A pause takes effect only when the product flag is set and the pause-publishing
                // feature is enabled.
                if (productFlags.IsPaused & pauseFeatureEnabled)
                {
                    SynchronizationHelper.NotifyPausedProduct(
                        cachedPackage,
                        productFlags.PauseFlag,
                        notifier,
                        _tenant.AuthenticationSettings.FriendlyName,
                        _tenant.Id,
                        isUpdate ? Enums.TaskKind.IntuneUpdatePaused : Enums.TaskKind.IntuneAppPaused,
                        _logger);
                    return;
                }

                // When an expired pause flag is updated successfully, the flags are read again so
                // the publish below uses the state after the change.
                if (productFlags.PauseExpired && _coreSettingsService.UpdatePauseFlag(productFlags.PauseFlag))
                {
                    productFlags = _coreSettingsService.GetProductFlags(productType, source, pattern.ProductId.Value, _tenant.Id, pattern.ConfigId);
                }

                List<Win32LoBApp> publishedOfKind;
                if (isUpdate)
                {
                    publishedOfKind = source == Enums.PackageSource.VELVEREN
                        ? IntuneSynchronizationHelper.FilterUpdates(_allPublishedPackages)
                        : IntuneSynchronizationHelper.FilterCustomUpdates(_allPublishedPackages);
                }
                else
                {
                    publishedOfKind = source == Enums.PackageSource.VELVEREN
                        ? IntuneSynchronizationHelper.FilterApplications(_allPublishedPackages)
                        : IntuneSynchronizationHelper.FilterCustomApplications(_allPublishedPackages);
                }

                // Only releases of the same kind and source are searched, so apps and updates, and
                // feeds from different sources, never supersede each other.
                var supersedence = FindLatestPublishedForSupersedence(sdp.SupersededPackages, publishedOfKind, source, isUpdate, pattern.ConfigId);
                Win32LoBApp latestPublished = supersedence.Item1;
                List<Win32LoBApp> supersededItems = supersedence.Item2;

                if (latestPublished != null)
                {
                    _logger?.LogInformation($"Resuming postponed Intune {productKind}: {sdp.Title} [{sdp.PackageId}]");

                    if (isUpdate)
                    {
                        if (source == Enums.PackageSource.VELVEREN)
                            await UpdateIntuneUpdate(cachedPackage, productFlags, latestPublished, notifier, cachedFile).ConfigureAwait(false);
                        else
                            await UpdateIntuneCustomUpdate(cachedPackage, productFlags, latestPublished, notifier, cachedFile).ConfigureAwait(false);
                    }
                    else if (source == Enums.PackageSource.VELVEREN)
                    {
                        await UpdateIntuneApplication(_intuneService, cachedPackage, productFlags, latestPublished, notifier, cachedFile).ConfigureAwait(false);
                    }
                    else
                    {
                        await UpdateIntuneCustomApplication(_intuneService, cachedPackage, productFlags, latestPublished, notifier, cachedFile).ConfigureAwait(false);
                    }

                    // A per-product publishing override on the search pattern takes precedence
                    // over the tenant-wide settings.
                    PublishingOptions publishingOptions = pattern.PublishingOptionsOverride ?? _tenant.PublishingSettings;

                    if (isUpdate)
                    {
                        // Older releases are removed only when the new one published successfully
                        // and deletion is on; a negative retention range turns removal off.
                        if (publishingOptions.DeleteUpdates && publishingOptions.UpdateRetentionRange >= 0 && cachedPackage.SuccessfullyPublished)
                        {
                            int retentionRange = Convert.ToInt32(publishingOptions.UpdateRetentionRange);
                            var appsToDelete = ResolveSupersededAppsToDelete(retentionRange, supersededItems, latestPublished.id, sdp.Title, Enums.ProductType.IntuneUpdate, _logger);
                            await DeleteSupersededApps(appsToDelete).ConfigureAwait(false);
                        }
                    }
                    else if (publishingOptions.DeleteApplications && publishingOptions.ApplicationRetentionRange >= 0 && cachedPackage.SuccessfullyPublished)
                    {
                        int retentionRange = Convert.ToInt32(publishingOptions.ApplicationRetentionRange);
                        var appsToDelete = ResolveSupersededAppsToDelete(retentionRange, supersededItems, latestPublished.id, sdp.Title, Enums.ProductType.IntuneApp, _logger);
                        await DeleteSupersededApps(appsToDelete).ConfigureAwait(false);
                    }

                    // The folder is deleted after any publish attempt, whatever its outcome.
                    FileSystem.DeleteFolder(cachedFolder.FullName);
                    return;
                }

                // With no superseded ids, or no published release matching them, there is nothing
                // to update in place, so the cached binary is dropped.
                _logger?.LogWarning($"The Intune {productKind} being resumed could not be matched to a previously published release based on the supersedence chain for [PackageId: {sdp.PackageId}]. The cache folder will be deleted.");

                FileSystem.DeleteFolder(cachedFolder.FullName);
            }
            catch (Exception ex)
            {
                _logger?.LogException("while resuming a postponed Intune " + productKind + " from " + cachedFolder.FullName, ex);
            }
        }

        /// <summary>
        /// A missing root folder or one with no entries is a normal case and returns without
        /// logging.
        /// </summary>
        private async Task ProcessPostponedIntuneBinaries(bool isUpdate, Enums.PackageSource source, Notificator notifier)
        {
            string rootFolder = IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(source, isUpdate, _tenant.Id);

            try
            {
                var rootDirectory = new DirectoryInfo(rootFolder);
                if (!rootDirectory.Exists)
                    return;

                // The pattern selects only top-level folders whose names contain at least four
                // hyphens; other folders in the root are ignored here.
                DirectoryInfo[] cachedFolders = rootDirectory.GetDirectories("*-*-*-*-*", SearchOption.TopDirectoryOnly);
                if (cachedFolders.Length == 0)
                    return;

                string productKind = isUpdate ? "update" : "application";

                _logger?.LogDebug($"There are {cachedFolders.Length} cached, postponed Intune {productKind} folder(s) to evaluate for {source}.");

                // End of the current day
                var now = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 59);

                foreach (var childFolder in cachedFolders)
                {
                    try
                    {
                        int delay = IntunePostponedBinaryHelper.GetEffectiveDelayForPostponedFolder(childFolder.FullName, isUpdate, _tenant.PublishingSettings, _logger);

                        // The creation time plus the delay is compared with the last second of
                        // today, so a folder is resumed on the day its delay ends, whatever the
                        // hour. For example, a folder created three days ago at 10:00 with a delay
                        // of 3 gives today 10:00, which is before 23:59:59, so it resumes now. A
                        // delay of zero or less resumes at once.
                        if (delay <= 0 || DateTime.Compare(childFolder.CreationTime.AddDays(delay), now) <= 0)
                        {
                            await ResumePostponedIntunePackage(childFolder, isUpdate, source, notifier).ConfigureAwait(false);
                            continue;
                        }

                        // A folder that is still waiting is rebuilt only to report its expected
                        // resume time again on this run.
                        var pattern = new SearchPattern(Path.Combine(childFolder.FullName, "AppInfo.xml"));
                        var sdp = new SoftwareDistributionPackage(Path.Combine(childFolder.FullName, "sdp.xml"));
                        var package = new Package(sdp, pattern, source);

                        SynchronizationHelper.NotifyDelayedProduct(
                            package,
                            notifier,
                            IntunePostponedBinaryHelper.GetPostponedResumeTime(rootFolder, sdp.PackageId, pattern.ConfigId, isUpdate, _tenant.PublishingSettings, _logger),
                            _logger);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while processing a cached, postponed Intune " + productKind + " in " + childFolder.FullName, ex);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while processing cached, postponed Intune " + (isUpdate ? "update" : "application") + " binaries", ex);
            }
        }

        /// <summary>
        /// Runs applications before updates, the VELVEREN source before each custom feed. All
        /// resumption for a kind finishes before any folder of that kind is cleaned.
        /// </summary>
        private async Task ProcessAllPostponedIntuneBinaries(Notificator notifier)
        {
            if (_tenant.EnableApplicationsPublishing)
            {
                await ProcessPostponedIntuneBinaries(false, Enums.PackageSource.VELVEREN, notifier).ConfigureAwait(false);
                foreach (var feed in CustomPipelineFeeds)
                {
                    await ProcessPostponedIntuneBinaries(false, feed, notifier).ConfigureAwait(false);
                }
            }

            if (_tenant.EnableUpdatesPublishing)
            {
                await ProcessPostponedIntuneBinaries(true, Enums.PackageSource.VELVEREN, notifier).ConfigureAwait(false);
                foreach (var feed in CustomPipelineFeeds)
                {
                    await ProcessPostponedIntuneBinaries(true, feed, notifier).ConfigureAwait(false);
                }
            }

            // Cleaning runs on the same folders that were just processed, with the same tenant
            // publishing settings, and only for kinds the tenant has enabled.
            if (_tenant.EnableApplicationsPublishing)
            {
                IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(Enums.PackageSource.VELVEREN, false, _tenant.Id), false, _tenant.PublishingSettings, _logger);
                foreach (var feed in CustomPipelineFeeds)
                {
                    IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(feed, false, _tenant.Id), false, _tenant.PublishingSettings, _logger);
                }
            }

            if (_tenant.EnableUpdatesPublishing)
            {
                IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(Enums.PackageSource.VELVEREN, true, _tenant.Id), true, _tenant.PublishingSettings, _logger);
                foreach (var feed in CustomPipelineFeeds)
                {
                    IntunePostponedBinaryHelper.CleanPostponedBinaryFolder(IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(feed, true, _tenant.Id), true, _tenant.PublishingSettings, _logger);
                }
            }
        }

        /// <summary>
        /// Returns the assignments in the first list that have no SameAs match in the second. For
        /// first {A, B} and second {B}, the result holds only A.
        /// </summary>
        private MobileAppAssignmentCollection GetExtraAssignments(
            List<MobileAppAssignment> firstAssignmentList,
            MobileAppAssignmentCollection secondAssignmentList)
        {
            var extraAssignments = new MobileAppAssignmentCollection();

            foreach (var assignment in firstAssignmentList)
            {
                bool found = false;
                try
                {
                    // Each assignment is compared with every item of the second collection, so the
                    // cost grows with the product of the two sizes.
                    foreach (var other in secondAssignmentList.Items)
                    {
                        if (assignment.SameAs(other))
                        {
                            found = true;
                            break;
                        }
                    }

                    if (!found)
                    {
                        _logger?.LogInformation($"An assignment has been found in the previous release that is not in the settings [GroupId:{assignment.target.groupId} Intent:{assignment.intent}]");
                        extraAssignments.Items.Add(assignment);
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while searching customer made assignments", ex);
                }
            }

            return extraAssignments;
        }
    }
}
