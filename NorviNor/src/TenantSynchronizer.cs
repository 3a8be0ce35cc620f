/*
 * Publishes one tenant's matched catalog packages to Intune as Win32 line-of-business update apps.
 * For each package it decides whether to skip it, republish it, rebuild its detection and
 * requirement rules, postpone it, replace an older published release, or create a new app.
 * ProcessIntuneUpdates drives the loop and reads the shared fields _allPublishedPackages, _tenant,
 * _cancellationToken and the settings services. It hands every upload to UploadIntuneApplication
 * through the thin Update and Create wrappers below, and _intuneService.Connect must succeed
 * before any package is handled. Per-package failures are logged and skipped, connection failures
 * become tenant notifications, and the source's product flags are reset at the end either way.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Microsoft.Identity.Client;
using Microsoft.UpdateServices.Administration;
using Newtonsoft.Json;
using AlroRex;
using AlroRex.ConfigApi.Client;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Helpers;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TorriLor;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Internet;
using NorviNor.Publishing;
using velveren.Logger.Extensions;
using Quartz;
using VelverenLogger = velveren.Logger.VelverenLogger;
using Extensions = velveren.Logger.Extensions;
using File = System.IO.File;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        /// <summary>
        /// Processes the packages matched for one source in list order. The source picks the Intune
        /// object type, the notes GUID extractor and the Update or Create wrapper. Nothing is
        /// returned: outcomes surface through logs, notifier notifications, Result.WebDownloads and
        /// the tenant's product flags.
        /// </summary>
        private async Task ProcessIntuneUpdates(List<Package> intuneUpdates, Enums.PackageSource source, Notificator notifier)
        {
            // 1-based position sent to the progress hub. It only advances for packages that reach
            // the progress step, so packages skipped earlier for a missing ProductId or an active
            // pause are not counted, while the total shown stays intuneUpdates.Count.
            var index = 0;
            // Used for identity tracking, detection rules and flag resets, so it has to agree with
            // source: VELVEREN maps to Update and every other source maps to CustomUpdate.
            var intuneObjType = source == Enums.PackageSource.VELVEREN
                ? Enums.IntuneObjectType.Update
                : Enums.IntuneObjectType.CustomUpdate;

            try
            {
                // Connect runs before any package is touched. An exception here skips the whole
                // batch and lands in the outer catch blocks, where only ArgumentException and
                // MsalServiceException produce a failed notification.
                await _intuneService.Connect(_tenant.Id).ConfigureAwait(false);

                // Built from the cached _allPublishedPackages rather than a fresh query, then
                // grown during the loop with each newly created app. A later package in the same
                // batch can therefore see an earlier one as published or superseded.
                var alreadyPublishedUpdates = new List<Win32LoBApp>();

                // Use the stored packages list instead of fetching anew.
                if (source == Enums.PackageSource.VELVEREN)
                {
                    alreadyPublishedUpdates = IntuneSynchronizationHelper.FilterUpdates(_allPublishedPackages);
                    _logger?.LogInformation($"{alreadyPublishedUpdates.Count} updates are already published in Intune.");
                }
                else
                {
                    alreadyPublishedUpdates = IntuneSynchronizationHelper.FilterCustomUpdates(_allPublishedPackages);
                    _logger?.LogInformation($"{alreadyPublishedUpdates.Count} custom updates are already published in Intune.");
                }

                foreach (Package intuneUpdate in intuneUpdates)
                {
                    // Flags are looked up by ProductId, so a package without one is skipped before
                    // its Sdp is rewritten or any progress is reported.
                    if (!intuneUpdate.MatchingSearchPattern.ProductId.HasValue)
                    {
                        _logger?.LogWarning($"Skipping Intune update {intuneUpdate.Sdp.Title} because it has no ProductId.");
                        continue;
                    }

                    // Combines the catalog PackageId with the pattern's ConfigId. The resolved id
                    // replaces Sdp.PackageId and is the value later compared with the GUID stored
                    // in each published app's notes and with the superseded ids.
                    var resolvedSeedPackageId = IntuneConfigurationIdentityResolver.ResolveSeedPackageId(
                        intuneUpdate.Sdp.PackageId,
                        intuneUpdate.MatchingSearchPattern.ConfigId);

                    // The title and PackageId edits below apply to the object returned by Clone,
                    // which is then stored back into intuneUpdate.Sdp.
                    intuneUpdate.Sdp = intuneUpdate.Sdp.Clone();
                    intuneUpdate.Sdp.ClearPrependingTitle();
                    intuneUpdate.Sdp.PackageId = resolvedSeedPackageId;
                    intuneUpdate.ResolvedSeedPackageId = resolvedSeedPackageId;

                    // Cancellation is checked after the Sdp rewrite and before any settings
                    // lookup. Breaking here ends the loop, but the finally block still resets the
                    // product flags.
                    if (_cancellationToken.IsCancellationRequested)
                    {
                        _logger?.LogWarning("Sync cancellation has been requested.");
                        break;
                    }

                    // Flags are keyed by product type, source, ProductId, tenant and ConfigId, so
                    // one product under two configurations carries separate pause, republish and
                    // recreate-detection flags.
                    var currentFlags = _coreSettingsService.GetProductFlags(Enums.ProductType.IntuneUpdate,
                                                                        source,
                                                                        intuneUpdate.MatchingSearchPattern.ProductId.Value,
                                                                        _tenant.Id,
                                                                        intuneUpdate.MatchingSearchPattern.ConfigId);

                    // A paused product is only skipped when the AllowPausePublishing feature is
                    // enabled. With the feature off, IsPaused is ignored and the package goes on.
                    var isConfigurationToolEnabled = _featureManagerService.
                            GetFeatureEnablement(Enums.FeatureFlags.AllowPausePublishing).
                            GetAwaiter().GetResult();

                    if (currentFlags.IsPaused && isConfigurationToolEnabled)
                    {
                        // A paused package gets a pause notification and moves to the next package
                        // with no download record, no published check and no progress report.
                        SynchronizationHelper.NotifyPausedProduct(intuneUpdate,
                                                                    currentFlags.PauseFlag,
                                                                    notifier,
                                                                    _tenant.AuthenticationSettings.FriendlyName,
                                                                    _tenant.Id,
                                                                    Enums.TaskKind.IntuneUpdatePaused,
                                                                    _logger);
                        continue;
                    }

                    // When the pause has lapsed and UpdatePauseFlag reports success, the flags are
                    // read again so later decisions see the reset state. If UpdatePauseFlag
                    // returns false, the old flags stay in use.
                    if (currentFlags.PauseExpired &&
                        _coreSettingsService.UpdatePauseFlag(currentFlags.PauseFlag))
                    {
                        // Refresh flags after PausedUntil have been reset
                        currentFlags = _coreSettingsService.GetProductFlags(Enums.ProductType.IntuneUpdate, source, intuneUpdate.MatchingSearchPattern.ProductId.Value, _tenant.Id, intuneUpdate.MatchingSearchPattern.ConfigId);
                        _logger?.LogInformation("Pause has expired for update: " + intuneUpdate.MatchingSearchPattern.Product);
                    }
                    
                    #region Add WebDownload info
                    // Records the source of the first installable item's binary. This needs at
                    // least one installable item, and a failure here lies outside both per-package
                    // handlers, so it ends processing of the whole batch.
                    Result.WebDownloads.AddUniqueItem(new WebDownload(intuneUpdate.MatchingSearchPattern.Vendor,
                                                                        intuneUpdate.MatchingSearchPattern.Product,
                                                                        intuneUpdate.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri,
                                                                        WebDownload.DownloadTarget.Binary));
                    try
                    {
                        // Only the first display-info entry's icon is considered. An icon for
                        // which IsCloudHostedIcon returns true gets no download record.
                        string iconUrl = intuneUpdate.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                        if (!SynchronizationHelper.IsCloudHostedIcon(iconUrl))
                        {
                            Result.WebDownloads.AddUniqueItem(new WebDownload(intuneUpdate.MatchingSearchPattern.Vendor,
                                                                            intuneUpdate.MatchingSearchPattern.Product,
                                                                            new Uri(iconUrl),
                                                                            WebDownload.DownloadTarget.Icon));
                        }
                    }
                    catch (UriFormatException ex)
                    {
                        // Logs the rejected URL. The nested try falls back to a message without
                        // the URL if reading the icon URL again throws.
                        try
                        {
                            _logger?.LogException("while adding webDownload info for an icon. [" + intuneUpdate.MatchingSearchPattern.DisplayInfoCollection[0].IconURL + "] is not a valid URL.", ex);
                        }
                        catch (Exception)
                        {
                            _logger?.LogException("while adding webDownload info for an icon. No Url provided", ex);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any other failure, such as an empty DisplayInfoCollection or a null URL
                        // refused by the Uri constructor, is logged, and the package still
                        // proceeds.
                        _logger?.LogException("while adding webDownload info for an icon", ex);
                    }
                    #endregion

                    // The published check scans alreadyPublishedUpdates and stops at the first app
                    // whose notes yield a first GUID equal to the resolved PackageId.
                    // alreadyPublishedUpdate then holds that app for the republish and detection
                    // branches.
                    var isAlreadyPublished = false;
                    Win32LoBApp alreadyPublishedUpdate = null;
                    // Find out if already exists as Published Update
                    foreach (var publishedUpdate in alreadyPublishedUpdates)
                    {
                        // This break only leaves the scan; the cancellation check before the
                        // progress step then stops the main loop.
                        if (_cancellationToken.IsCancellationRequested)
                        {
                            _logger?.LogWarning("Sync cancellation has been requested.");
                            break;
                        }

                        try
                        {
                            // The extractor depends on source, so update and custom-update apps
                            // are told apart by how their notes are parsed. An app whose notes
                            // yield no GUID is passed over.
                            var publishedUpdateGuidString = "";
                            if (source == Enums.PackageSource.VELVEREN)
                            {
                                publishedUpdateGuidString = IntuneSynchronizationHelper.ExtractFirstUpdateGuid(publishedUpdate.notes, _logger);
                            }
                            else
                            {
                                publishedUpdateGuidString = IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(publishedUpdate.notes, _logger);
                            }
                            if (string.IsNullOrEmpty(publishedUpdateGuidString))
                            {
                                continue;
                            }

                            // The Guid constructor throws FormatException on a malformed string.
                            // That lands in the catch below, which logs the app's name and id and
                            // moves to the next app.
                            var publishedUpdateGuid = new Guid(publishedUpdateGuidString);
                            if (intuneUpdate.Sdp.PackageId == publishedUpdateGuid)
                            {
                                isAlreadyPublished = true;
                                alreadyPublishedUpdate = publishedUpdate;
                                _logger?.LogInformation(intuneUpdate.Sdp.Title + " is already published as an update.");
                                // On a match, the configuration identity is tracked against the
                                // published app id and the app's metadata is synchronized from the
                                // package before the scan stops. This happens for every
                                // already-published package, whatever its flags.
                                IntuneConfigurationTrackingWriter.TryTrackIntuneConfigurationIdentity(
                                    _productConfigurationTrackingRepository,
                                    intuneUpdate,
                                    SynchronizationHelper.GetProductType(intuneObjType),
                                    publishedUpdate.id,
                                    _tenant.Id,
                                    _logger);
                                await new IntunePackageMetadataSynchronizer(_intuneService,
                                                                            publishedUpdate,
                                                                            intuneUpdate,
                                                                            intunePackageIsACustomUpdate: false,
                                                                            _loggerFactory).Synchronize().ConfigureAwait(false);
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException("while getting the GUID of " + publishedUpdate.displayName + " [" + publishedUpdate.id + "] from the Notes field", ex);
                            continue;
                        }
                    }
                    try
                    {
                        // Catches a cancellation raised during the scan and breaks the main loop
                        // before any publishing call is made for this package.
                        if (!_cancellationToken.IsCancellationRequested)
                        {
                            // Report progress on Intune Update
                            index++;
                            // Reports the package title with index and the batch size, so the hub
                            // sees, for example, 3 of 10 even when earlier packages were skipped.
                            _workerSyncHubClient.NotifySyncProgress(new SyncProgressChanged(Enums.ProductType.IntuneUpdate,
                                                                                            intuneUpdate.Sdp.Title,
                                                                                            index,
                                                                                            intuneUpdates.Count));

                            _logger?.LogInformation($"Processing Intune update {index}/{intuneUpdates.Count}");

                            // Branch order matters. Republish wins over detection recreation when
                            // both flags are set, and both need the package to be already
                            // published. A published package with neither flag gets nothing beyond
                            // the metadata sync above.
                            if (isAlreadyPublished && currentFlags?.RepublishProduct == true)
                            {
                                if (source == Enums.PackageSource.VELVEREN)
                                {
                                    // Republishing uploads the package again over the very app
                                    // that already holds it, then continues with the next package.
                                    await UpdateIntuneUpdateContent(intuneUpdate, currentFlags, alreadyPublishedUpdate, notifier).ConfigureAwait(false);
                                }
                                else
                                {
                                    await UpdateIntuneCustomUpdateContent(intuneUpdate, currentFlags, alreadyPublishedUpdate, notifier).ConfigureAwait(false);
                                }
                                continue;
                            }

                            // Recreation of Detections
                            if (isAlreadyPublished && currentFlags?.RecreateDetection == true)
                            {
                                _logger?.LogInformation($"{NorviNor.My.Resources.Resources.Info_RecreatingDetectionScriptRequested} [{intuneUpdate.Sdp.Title}]");
                                // Detection and requirement rules are rebuilt from the package and
                                // pushed to the existing app in that order. The RecreateDetection
                                // flag is then cleared so a later run does not repeat the work.
                                var detectionRules = GetIntuneDetectionRules(intuneUpdate, intuneObjType);
                                var requirement = GetIntuneRequirementRules(intuneUpdate);
                                await _intuneService.UpdateDetectionAsync(alreadyPublishedUpdate, detectionRules).ConfigureAwait(false);
                                await _intuneService.UpdateRequirementsAsync(alreadyPublishedUpdate, requirement).ConfigureAwait(false);

                                SynchronizationHelper.ResetIntuneRecreateDetectionFlag(_coreSettingsService, intuneUpdate, intuneObjType, _tenant.Id);
                                continue;
                            }

                            // new Intune Update
                            if (!isAlreadyPublished)
                            {
                                // supersededUpdates collects every published app matched by one of
                                // the package's superseded ids, for retention cleanup.
                                // supersededUpdate is the newest of those matches by
                                // createdDateTime and becomes the app to replace.
                                Win32LoBApp supersededUpdate = null;
                                var supersededUpdates = new List<Win32LoBApp>();
                                // With a null or empty SupersededPackages list the scan is
                                // skipped, supersededUpdate stays null and the package goes to
                                // creation.
                                if (intuneUpdate.Sdp.SupersededPackages != null && intuneUpdate.Sdp.SupersededPackages.Count > 0)
                                {
                                    foreach (var publishedUpdate in alreadyPublishedUpdates)
                                    {
                                        try
                                        {
                                            var publishedUpdateGuidString = "";
                                            if (source == Enums.PackageSource.VELVEREN)
                                            {
                                                publishedUpdateGuidString = IntuneSynchronizationHelper.ExtractFirstUpdateGuid(publishedUpdate.notes, _logger);
                                            }
                                            else
                                            {
                                                publishedUpdateGuidString = IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(publishedUpdate.notes, _logger);
                                            }
                                            if (string.IsNullOrEmpty(publishedUpdateGuidString))
                                            {
                                                continue;
                                            }

                                            var publishedUpdateGuid = new Guid(publishedUpdateGuidString);
                                            // Each published app's GUID is tested against every
                                            // superseded id, together with the package's ConfigId.
                                            // The break after the first match keeps one app from
                                            // being added to supersededUpdates twice.
                                            foreach (var supersededPackageId in intuneUpdate.Sdp.SupersededPackages)
                                            {
                                                try
                                                {
                                                    if (IntuneConfigurationIdentityResolver.IsSupersededMatch(
                                                        supersededPackageId,
                                                        intuneUpdate.MatchingSearchPattern.ConfigId,
                                                        publishedUpdateGuid))
                                                    {
                                                        supersededUpdates.Add(publishedUpdate);
                                                        if (supersededUpdate == null)
                                                        {
                                                            supersededUpdate = publishedUpdate;
                                                        }
                                                        else
                                                        {
                                                            // Compare is above zero only when publishedUpdate
                                                            // was created later. Example: matches created on day
                                                            // 2 and day 5 leave the day 5 app as
                                                            // supersededUpdate, whichever is scanned first.
                                                            if (DateTime.Compare(publishedUpdate.createdDateTime, supersededUpdate.createdDateTime) > 0)
                                                            {
                                                                supersededUpdate = publishedUpdate;
                                                            }
                                                        }
                                                        break;
                                                    }
                                                }
                                                catch (Exception ex1)
                                                {
                                                    _logger?.LogException("while searching for a previous release of " + publishedUpdate.displayName, ex1);
                                                    continue;
                                                }
                                            }
                                        }
                                        catch (Exception ex2)
                                        {
                                            // A failure reading or parsing an app's GUID is logged
                                            // with its name, and the scan continues with the next
                                            // app.
                                            _logger?.LogException(": " + publishedUpdate.displayName + " does not seem to have been published by RallaTix (Notes field does not contain a GUID). ", ex2);
                                        }
                                    }
                                }
                                // A superseded app marks a newer release of something already in
                                // Intune, so delay and postponement rules apply. Products without
                                // a predecessor take the else branch and are created at once,
                                // without delay.
                                if (supersededUpdate != null)
                                {
                                    // A per-product override replaces the tenant's publishing
                                    // settings as a whole for the delay and deletion decisions
                                    // below.
                                    var applicablePublishingOptions = intuneUpdate.MatchingSearchPattern.PublishingOptionsOverride
                                                                      ?? _tenant.PublishingSettings;

                                    var cachePath = IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(
                                        source,
                                        isUpdate: true,
                                        _tenant.Id);
                                    // The delay is zero unless DelayUpdates is on, and zero
                                    // disables postponing in the else-if below.
                                    var baseDelayUpdates = applicablePublishingOptions.DelayUpdates
                                        ? applicablePublishingOptions.UpdateDelayRange
                                        : 0;
                                    // Age in whole days since CatalogCreationDate, truncated by
                                    // the int cast. Example: with a 7-day delay, an age of 6.9
                                    // days gives 6 < 7 and the package is postponed, while 7.2
                                    // days gives 7 and it is published.
                                    var daysSinceCatalogCreation = (int)(DateTime.Now.ToUniversalTime() - intuneUpdate.CatalogCreationDate).TotalDays;
                                    _logger?.LogDebug(
                                        $"Delay evaluation for the Intune update {intuneUpdate.MatchingSearchPattern.Product}: effective delay {baseDelayUpdates} day(s) " +
                                        $"({(intuneUpdate.MatchingSearchPattern.PublishingOptionsOverride != null ? "per-product override" : "tenant setting")}), " +
                                        $"catalog release date {intuneUpdate.CatalogCreationDate:u}, package age {daysSinceCatalogCreation} day(s).");

                                    // The postponed check comes first. An already cached package
                                    // only gets a delayed notification with its stored resume time
                                    // and is neither re-cached nor published in this pass.
                                    if (IntunePostponedBinaryHelper.IsAlreadyPostponed(
                                        cachePath,
                                        intuneUpdate.Sdp.PackageId,
                                        intuneUpdate.MatchingSearchPattern.ConfigId,
                                        _logger))
                                    {
                                        _logger?.LogInformation($"{intuneUpdate.MatchingSearchPattern.Product} is already cached for later publishing.");
                                        SynchronizationHelper.NotifyDelayedProduct(
                                            intuneUpdate,
                                            notifier,
                                            IntunePostponedBinaryHelper.GetPostponedResumeTime(
                                                cachePath,
                                                intuneUpdate.Sdp.PackageId,
                                                intuneUpdate.MatchingSearchPattern.ConfigId,
                                                isUpdate: true,
                                                _tenant.PublishingSettings,
                                                _logger),
                                            _logger);
                                    }
                                    else if (baseDelayUpdates > 0 && daysSinceCatalogCreation < baseDelayUpdates)
                                    {
                                        // The resume date counts the delay from now, not from the
                                        // catalog creation date.
                                        DateTime resumeDateTime = SynchronizationHelper.ComputeResumeDate(DateTime.Now, baseDelayUpdates);
                                        _logger?.LogInformation(
                                            $"The updating of the Intune update for {intuneUpdate.MatchingSearchPattern.Product} is delayed by {baseDelayUpdates} day(s). " +
                                            "Caching content for later publishing. Processing will resume after: " + resumeDateTime.ToShortDateString());
                                        // Stores the package content under cachePath so that a
                                        // later run can find it as already postponed.
                                        await CacheIntunePostponedBinary(cachePath, intuneUpdate, Enums.ProductType.IntuneUpdate, notifier).ConfigureAwait(false);

                                    }
                                    else
                                    {
                                        if (source == Enums.PackageSource.VELVEREN)
                                        {
                                            // Replaces the newest superseded app via
                                            // UploadIntuneApplication, with no cached payload.
                                            await UpdateIntuneUpdate(intuneUpdate, currentFlags, supersededUpdate, notifier).ConfigureAwait(false);
                                        }
                                        else
                                        {
                                            await UpdateIntuneCustomUpdate(intuneUpdate, currentFlags, supersededUpdate, notifier).ConfigureAwait(false);
                                        }

                                        // Older releases are only cleaned up when DeleteUpdates is
                                        // set, the retention range is zero or more, and the upload
                                        // marked the package SuccessfullyPublished.
                                        if (applicablePublishingOptions.DeleteUpdates && applicablePublishingOptions.UpdateRetentionRange >= 0)
                                        {
                                            if (intuneUpdate.SuccessfullyPublished)
                                            {
                                                var updateRetentionRange = Convert.ToInt32(applicablePublishingOptions.UpdateRetentionRange);
                                                // Picks the apps to delete from all matched
                                                // superseded apps, using the retention count and the
                                                // id of the app just replaced.
                                                var supersededAppsToDelete = ResolveSupersededAppsToDelete(
                                                    updateRetentionRange,
                                                    supersededUpdates,
                                                    supersededUpdate.id,
                                                    intuneUpdate.Sdp.Title,
                                                    Enums.ProductType.IntuneUpdate,
                                                    _logger);

                                                await DeleteSupersededApps(supersededAppsToDelete).ConfigureAwait(false);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Pending republish or recreate-detection flags for a product
                                    // with no predecessor are cleared before creation. If either
                                    // was cleared, the flags are read again.
                                    var settingsUpdated = false;

                                    if (currentFlags?.RepublishProduct ?? false)
                                    {
                                        SynchronizationHelper.ResetIntuneRepublishProductFlag(_coreSettingsService, intuneUpdate, intuneObjType, _tenant.Id);
                                        settingsUpdated = true;
                                    }

                                    if (currentFlags?.RecreateDetection ?? false)
                                    {
                                        SynchronizationHelper.ResetIntuneRecreateDetectionFlag(_coreSettingsService, intuneUpdate, intuneObjType, _tenant.Id);
                                        settingsUpdated = true;
                                    }

                                    if (settingsUpdated)
                                    {
                                        currentFlags = _coreSettingsService.GetProductFlags(Enums.ProductType.IntuneUpdate, source, intuneUpdate.MatchingSearchPattern.ProductId.Value, _tenant.Id, intuneUpdate.MatchingSearchPattern.ConfigId);
                                    }

                                    if (source == Enums.PackageSource.VELVEREN)
                                    {
                                        var newIntuneUpdate = await CreateNewIntuneUpdate(intuneUpdate, currentFlags, notifier).ConfigureAwait(false);
                                        // A created app that is not null joins
                                        // alreadyPublishedUpdates, so later packages in this batch
                                        // can match it as published or as superseded.
                                        if (newIntuneUpdate is not null) alreadyPublishedUpdates.Add(newIntuneUpdate);
                                    }
                                    else
                                    {
                                        var newIntuneUpdate = await CreateNewIntuneCustomUpdate(intuneUpdate, notifier).ConfigureAwait(false);
                                        if (newIntuneUpdate is not null) alreadyPublishedUpdates.Add(newIntuneUpdate);
                                    }
                                }
                            }
                        }
                        else
                        {
                            _logger?.LogWarning("Sync cancellation has been requested.");
                            break;
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception while handling one package is logged, and the loop
                        // continues with the next package.
                        _logger?.LogException("while processing an Intune update", ex);
                        continue;
                    }
                }
            }
            catch (ArgumentException ex)
            {
                // Becomes a failed, network-cause notification for the tenant. When the parameter
                // is "authority" and the message mentions the Uri format, a help link is added to
                // both the message and the log entry.
                Notification notification = new(Enums.TaskKind.Other)
                {
                    Status = Enums.PublishingResult.Failed,
                    Cause = Enums.Causes.NetworkIssue,
                    TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                    TenantId = _tenant.Id,
                };
                var errorMessage = $"An error occurred while connecting to Intune: {ex.Message}.";
                if (ex.ParamName == "authority" && ex.Message.Contains("should be in Uri format"))
                {
                    errorMessage += " Please see: https://rallatix.com/ui-doc-authority-uri-format";
                    _logger?.LogException("while connecting to Intune", ex, "https://rallatix.com/ui-doc-authority-uri-format");
                }
                else
                {
                    _logger?.LogException("while connecting to Intune", ex);
                }
                notification.ErrorMessage = errorMessage;
                notifier.AddNotification(notification);
            }
            catch (MsalServiceException ex)
            {
                // MSAL service errors get the same notification. A message about an invalid client
                // secret adds a help link about the app registration.
                Notification notification = new(Enums.TaskKind.Other)
                {
                    Status = Enums.PublishingResult.Failed,
                    Cause = Enums.Causes.NetworkIssue,
                    TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                    TenantId = _tenant.Id,
                };
                var errorMessage = $"An error occurred while connecting to Intune: {ex.Message}.";
                if (ex.Message.Contains("Invalid client secret is provided"))
                {
                    errorMessage += " Please see: https://rallatix.com/ui-doc-azure-app-registration-win32";
                    _logger?.LogException("while connecting to Intune", ex, "https://rallatix.com/ui-doc-azure-app-registration-win32");
                }
                else
                {
                    _logger?.LogException("while connecting to Intune", ex);
                }
                notification.ErrorMessage = errorMessage;

                notifier.AddNotification(notification);
            }
            catch (Exception ex)
            {
                // Any other exception that reaches this level is only logged, and no notification
                // is raised.
                _logger?.LogException("while connecting to Intune", ex);
            }
            finally
            {
                // Clears all Intune update product flags for this source and tenant, whether the
                // loop finished, broke on cancellation or failed.
                SynchronizationHelper.ResetAllIntuneUpdateProductFlags(_coreSettingsService, source, _tenant.Id);
            }
            SynchronizationHelper.ResetAllIntuneUpdateProductFlags(_coreSettingsService, source, _tenant.Id);
        }

        /// <summary>
        /// Updates Intune update
        /// </summary>
        private async Task UpdateIntuneUpdate(Package newIntuneUpdate,
                                            ProductFlags currentFlags,
                                            Win32LoBApp replacedIntuneUpdate,
                                            Notificator notifier,
                                            FileInfo cachedPayloadFile = null)
        {
            // Reads the replaced app's first update GUID from its notes for the log message only.
            // cachedPayloadFile lets a caller pass content cached earlier; it is null on the
            // direct path from ProcessIntuneUpdates.
            _logger?.LogInformation($"Updating Intune update: {replacedIntuneUpdate.displayName} [{IntuneSynchronizationHelper.ExtractFirstUpdateGuid(replacedIntuneUpdate.notes, _logger)}] with {newIntuneUpdate.Sdp.Title} [{newIntuneUpdate.Sdp.PackageId}]");
            await UploadIntuneApplication(_intuneService,
                                            Enums.IntuneObjectType.Update,
                                            newIntuneUpdate,
                                            currentFlags,
                                            replacedIntuneUpdate,
                                            notifier,
                                            cachedPayloadFile).ConfigureAwait(false);
        }

        /// <summary>
        /// Same as UpdateIntuneUpdate but uploads as CustomUpdate, and the logged GUID comes from
        /// the custom-update extractor.
        /// </summary>
        private async Task UpdateIntuneCustomUpdate(Package newIntuneUpdate,
                                                    ProductFlags currentFlags,
                                                    Win32LoBApp replacedIntuneUpdate,
                                                    Notificator notifier,
                                                    FileInfo cachedPayloadFile = null)
        {
            _logger?.LogInformation($"Updating Intune custom update: {replacedIntuneUpdate.displayName} [{IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(replacedIntuneUpdate.notes, _logger)}] with {newIntuneUpdate.Sdp.Title} [{newIntuneUpdate.Sdp.PackageId}]");
            await UploadIntuneApplication(_intuneService,
                                            Enums.IntuneObjectType.CustomUpdate,
                                            newIntuneUpdate,
                                            currentFlags,
                                            replacedIntuneUpdate,
                                            notifier,
                                            cachedPayloadFile).ConfigureAwait(false);
        }

        /// <summary>
        /// Republish path. The app passed as replaced is the one already holding this package
        /// rather than a predecessor, and no cached payload is given.
        /// </summary>
        private async Task UpdateIntuneUpdateContent(Package intuneUpdate,
                                                    ProductFlags currentFlags,
                                                    Win32LoBApp existingIntuneUpdate,
                                                    Notificator notifier)
        {
            _logger?.LogInformation($"Republishing Intune update: {intuneUpdate.Sdp.Title}");
            await UploadIntuneApplication(_intuneService,
                                            Enums.IntuneObjectType.Update,
                                            intuneUpdate,
                                            currentFlags,
                                            existingIntuneUpdate,
                                            notifier).ConfigureAwait(false);
        }

        /// <summary>
        /// Custom-update counterpart of UpdateIntuneUpdateContent, uploading as CustomUpdate over
        /// the existing app.
        /// </summary>
        private async Task UpdateIntuneCustomUpdateContent(Package intuneUpdate,
                                                    ProductFlags currentFlags,
                                                    Win32LoBApp existingIntuneUpdate,
                                                    Notificator notifier)
        {
            _logger?.LogInformation($"Republishing Intune custom update: {intuneUpdate.Sdp.Title}");
            await UploadIntuneApplication(_intuneService,
                                            Enums.IntuneObjectType.CustomUpdate,
                                            intuneUpdate,
                                            currentFlags,
                                            existingIntuneUpdate,
                                            notifier).ConfigureAwait(false);
        }

        /// <summary>
        /// Creates new Intune Update
        /// </summary>
        private async Task<Win32LoBApp> CreateNewIntuneUpdate(Package intuneUpdate,
                                                            ProductFlags currentFlags,
                                                            Notificator notifier)
        {
            // Passes null flags and no replaced app. The returned Win32LoBApp may be null, and the
            // caller checks for that before adding it to its list.
            _logger?.LogInformation("Creating new Intune update: " + intuneUpdate.Sdp.Title);
            var newIntuneUpdate = await UploadIntuneApplication(_intuneService,
                                                                Enums.IntuneObjectType.Update,
                                                                intuneUpdate,
                                                                null,
                                                                null,
                                                                notifier).ConfigureAwait(false);
            return newIntuneUpdate;
        }

        /// <summary>
        /// Creates the app as CustomUpdate with null flags and no replaced app; unlike
        /// CreateNewIntuneUpdate it takes no flags parameter.
        /// </summary>
        private async Task<Win32LoBApp> CreateNewIntuneCustomUpdate(Package intuneUpdate,
                                                                    Notificator notifier)
        {
            _logger?.LogInformation("Creating new Intune custom update: " + intuneUpdate.Sdp.Title);
            var newIntuneUpdate = await UploadIntuneApplication(_intuneService,
                                                                Enums.IntuneObjectType.CustomUpdate,
                                                                intuneUpdate,
                                                                null,
                                                                null,
                                                                notifier).ConfigureAwait(false);
            return newIntuneUpdate;
        }
    }
}
