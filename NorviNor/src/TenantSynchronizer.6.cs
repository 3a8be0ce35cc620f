/*
 * Publishes catalog updates to Intune for one tenant. Each package is matched against the Win32
 * apps already in Intune by a GUID read from the app's notes field, and the code then takes one of
 * several paths: it syncs metadata, republishes content, rebuilds detection and requirement rules,
 * replaces a superseded app (or caches it when a delay applies), or creates a new app. Every
 * publishing path goes through UploadIntuneApplication, with Win32App for the Intune source and
 * Win32CustomApp for every other source. The Intune service must be connected before any lookup,
 * and update product flags are reset for the source once processing ends.
 */
using Microsoft.Identity.Client;
using velveren.Logger;
using velveren.Logger.Extensions;
using velveren.Usage.Common.Apis.SqliteQueue;
using velveren.Usage.Common.Apis.Telemetry.Appinsights.Events;
using AlroRex.ConfigApi.Client;
using AlroRex.Events;
using AlroRex.FileSystem;
using AlroRex.Internet;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Repositories.Interfaces;
using AlroRex.Repositories.JsonServices;
using AlroRex.ScriptRunner.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Updating;
using PelbeFen;
using TorriLor;
using TordeNia;
using TordeNia.Exceptions;
using TordeNia.Exceptions.SevenZip;
using TordeNia.FileSystem.IniFile;
using TordeNia.Internet;
using TordeNia.Intune;
using TordeNia.Objects;
using TordeNia.Publishing.Configurations;
using TordeNia.ScriptRunner.SpecialCases;
using TordeNia.Updating;
using NorviNor.BackgroundJobs;
using NorviNor.DataFactories;
using NorviNor.GitHub;
using NorviNor.Publishing;
using NorviNor.Repositories.Interfaces;
using NorviNor.Services;
using NorviNor.Services.Interfaces;
using Quartz;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        #region Intune Methods

        /// <summary>
        /// Handles a batch of updates of one source in list order. A connection or authentication
        /// failure stops the whole batch and becomes a tenant notification. A failure inside one
        /// update's publishing step is logged, and the loop moves on to the next update.
        /// </summary>
        private async Task ProcessIntuneUpdates(List<Package> intuneUpdates, Enums.PackageSource source, Notificator notifier)
        {
            // Counts only updates that reach the progress step, so paused or skipped ones are left
            // out. Example: with 5 updates and 1 paused, progress ends at 4/5.
            var counter = 0;
            // The Intune source maps to Win32App and any other source maps to Win32CustomApp. This
            // type later drives the tracking product type, the detection rules and the flag
            // resets.
            var publishedIntuneObjectType = source == Enums.PackageSource.Intune
                ? Enums.IntuneObjectType.Win32App
                : Enums.IntuneObjectType.Win32CustomApp;

            try
            {
                // Must come first, because every later _intuneService call depends on the tenant
                // connection. Its ArgumentException or MsalServiceException is caught by the outer
                // handlers below.
                await _intuneService.Connect(_tenant.Id).ConfigureAwait(false);

                // Apps created during this call are appended to this list. Later packages in the
                // same batch can then match them as already published or as superseded.
                var alreadyPublishedPackages = new List<Win32LoBApp>();
                if (source == Enums.PackageSource.Intune)
                {
                    // For the Intune source, the list comes from FilterUpdates over
                    // _allPublishedPackages.
                    alreadyPublishedPackages = IntuneSynchronizationHelper.FilterUpdates(_allPublishedPackages);
                    _logger?.LogInformation($"{alreadyPublishedPackages.Count} updates are already published in Intune.");
                }
                else
                {
                    // For any other source, the list comes from FilterCustomUpdates instead.
                    alreadyPublishedPackages = IntuneSynchronizationHelper.FilterCustomUpdates(_allPublishedPackages);
                    _logger?.LogInformation($"{alreadyPublishedPackages.Count} custom updates are already published in Intune.");
                }

                foreach (var intuneUpdate in intuneUpdates)
                {
                    // ProductId is needed for every GetProductFlags call, so packages without one
                    // are skipped before any other work.
                    if (!intuneUpdate.MatchingSearchPattern.ProductId.HasValue)
                    {
                        _logger?.LogWarning($"Skipping Intune update {intuneUpdate.Sdp.Title} because it has no ProductId.");
                        continue;
                    }

                    // The seed package ID combines the catalog PackageId with the search pattern's
                    // ConfigId. Matching against GUIDs in notes at the already-published check
                    // compares with this resolved value, not the raw catalog ID.
                    var resolvedSeedPackageId = IntuneConfigurationIdentityResolver.ResolveSeedPackageId(
                        intuneUpdate.Sdp.PackageId,
                        intuneUpdate.MatchingSearchPattern.ConfigId);
                    // The title and PackageId edits that follow are made on the object returned by
                    // Clone, not on the Sdp that was first assigned to this package.
                    intuneUpdate.Sdp = intuneUpdate.Sdp.Clone();
                    intuneUpdate.Sdp.ClearPrependingTitle();
                    intuneUpdate.Sdp.PackageId = resolvedSeedPackageId;
                    intuneUpdate.ResolvedSeedPackageId = resolvedSeedPackageId;

                    // When cancellation is requested here, the else branch at the end of the loop
                    // stops all remaining updates.
                    if (!_cancellationToken.IsCancellationRequested)
                    {
                        // Flags are keyed by product type, source, product ID, tenant and config
                        // ID, so two configurations of the same product can hold different pause
                        // or republish settings.
                        var currentFlags = _coreSettingsService
                            .GetProductFlags(ProductType.Third, source, intuneUpdate.MatchingSearchPattern.ProductId.Value,
                                _tenant.Id, intuneUpdate.MatchingSearchPattern.ConfigId);

                        // Pausing only takes effect when both the product flag and the
                        // PausePublishing feature are on. With the feature off, a paused product
                        // is processed as normal.
                        var isUpdatePausedFeatureEnabled = _featureManagerService.GetFeatureEnablement(FeatureFlags.PausePublishing).GetAwaiter().GetResult();

                        if (currentFlags.IsPaused
                            && isUpdatePausedFeatureEnabled)
                        {
                            // A paused product gets a notification and is skipped without being
                            // counted in progress.
                            SynchronizationHelper.NotifyPausedProduct(intuneUpdate, currentFlags.PauseFlag, notifier, _tenant.AuthenticationSettings.FriendlyName, _tenant.Id, TaskKind.IntuneUpdate, _logger);
                            continue;
                        }

                        // UpdatePauseFlag runs only when the pause has expired. Flags are read
                        // again only if it returns true, so the later republish and detection
                        // checks see the stored state after the change.
                        if (currentFlags.PauseExpired && _coreSettingsService.UpdatePauseFlag(currentFlags.PauseFlag))
                        {
                            currentFlags = _coreSettingsService
                                .GetProductFlags(ProductType.Third, source, intuneUpdate.MatchingSearchPattern.ProductId.Value,
                                    _tenant.Id, intuneUpdate.MatchingSearchPattern.ConfigId);
                            _logger?.LogInformation("Pause has expired for update: " + intuneUpdate.MatchingSearchPattern.Product);
                        }

                        // Records the first installable item's origin URI as an executable
                        // download. AddUniqueItem keeps repeats of the same download from piling
                        // up in the result.
                        Result.WebDownloads.AddUniqueItem(new WebDownload(intuneUpdate.MatchingSearchPattern.Vendor, intuneUpdate.MatchingSearchPattern.Product, intuneUpdate.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri, WebDownload.DownloadTarget.ExecutablePackage));
                        try
                        {
                            // Only the first display info entry's icon is considered. An invalid
                            // URL makes new Uri throw UriFormatException, and any other failure
                            // falls to the general catch; both only log, so the update still goes
                            // ahead.
                            string iconsource = intuneUpdate.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                            // Cloud-hosted icons need no WebDownloads tracking.
                            if (!SynchronizationHelper.IsCloudHostedIcon(iconsource))
                            {
                                Result.WebDownloads.AddUniqueItem(new WebDownload(intuneUpdate.MatchingSearchPattern.Vendor, intuneUpdate.MatchingSearchPattern.Product, new Uri(iconsource), WebDownload.DownloadTarget.Icon));
                            }
                        }
                        catch (UriFormatException ex) // Workaround to prevent errors when the icon url contain invalid characters
                        {
                            // If building the message with the URL throws again, a message without
                            // the URL is logged instead.
                            try
                            {
                                _logger?.LogException("while adding webDownload info for an icon. ["
                                    + intuneUpdate.MatchingSearchPattern.DisplayInfoCollection[0].IconURL + "] is not a valid URL.", ex);
                            }
                            catch (Exception)
                            {
                                _logger?.LogException("while adding webDownload info for an icon. No Url provided", ex);
                            }
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException("while adding webDownload info for an icon", ex);
                        }

                        // Check if update is already published
                        var isAlreadyPublished = false;
                        // Holds the matched app so the republish and detection branches below can
                        // act on it.
                        Win32LoBApp alreadyPublishedUpdate = null;
                        // The first published app whose notes GUID equals the resolved seed ID
                        // wins, and the loop breaks there. Apps with no GUID are passed over.
                        foreach (var publishedUpdate in alreadyPublishedPackages)
                        {
                            // Cancellation here only ends this inner search. The check before
                            // processing then ends the outer loop.
                            if (_cancellationToken.IsCancellationRequested == false)
                            {
                                try
                                {
                                    string updateGuid;
                                    // Published updates and custom updates store their GUID in
                                    // notes in different forms, so each source uses its own
                                    // extractor.
                                    if (source == Enums.PackageSource.Intune)
                                    {
                                        updateGuid = IntuneSynchronizationHelper.ExtractFirstUpdateGuid(publishedUpdate.notes, _logger);
                                    }
                                    else
                                    {
                                        updateGuid = IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(publishedUpdate.notes, _logger);
                                    }

                                    if (!string.IsNullOrEmpty(updateGuid))
                                    {
                                        // A malformed GUID string makes the Guid constructor
                                        // throw. The catch below logs it and moves on to the next
                                        // published app, so one bad notes field does not block
                                        // matching.
                                        var publishedUpdateGuid = new Guid(updateGuid);
                                        if (intuneUpdate.Sdp.PackageId == publishedUpdateGuid)
                                        {
                                            // Already Published
                                            isAlreadyPublished = true;
                                            alreadyPublishedUpdate = publishedUpdate;
                                            _logger?.LogInformation(intuneUpdate.Sdp.Title + " is already published as an update.");
                                            // Records which Intune app ID this package and
                                            // configuration map to, using the product type derived
                                            // from the object type.
                                            IntuneConfigurationTrackingWriter.TryTrackIntuneConfigurationIdentity(
                                                _productConfigurationTrackingRepository,
                                                intuneUpdate,
                                                SynchronizationHelper.GetProductType(publishedIntuneObjectType),
                                                publishedUpdate.id,
                                                _tenant.Id,
                                                _logger);
                                            // Always syncs metadata for a matched app, before the
                                            // republish or detection flags are checked. The false
                                            // argument is passed as shown.
                                            var synchronizer = new IntunePackageMetadataSynchronizer(_intuneService, publishedUpdate,
                                                intuneUpdate, false, _loggerFactory);

                                            await synchronizer.Synchronize().ConfigureAwait(false);
                                            break;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    _logger?.LogException("while getting the GUID of " + publishedUpdate.displayName + " [" + publishedUpdate.id + "] from the Notes field", ex);
                                }
                            }
                            else
                            {
                                _logger?.LogWarning("Sync cancellation has been requested.");
                                break;
                            }
                        }

                        try
                        {
                            // Cancellation is checked again, because the metadata sync above is
                            // awaited and may take time.
                            if (!_cancellationToken.IsCancellationRequested)
                            {
                                counter++;
                                // Sends progress as counter out of the full batch count, including
                                // the skipped updates in that total.
                                _workerSyncHubClient.NotifySyncProgress(new SyncProgressChanged(ProductType.Third, intuneUpdate.Sdp.Title, counter, intuneUpdates.Count));
                                _logger?.LogInformation(string.Format("Processing Intune update {0}/{1}", counter, intuneUpdates.Count));

                                // If already published, we can either re-publish or create new detection, requirement or content
                                if (isAlreadyPublished && currentFlags?.RepublishProduct == true)
                                {
                                    // Update content
                                    if (source == Enums.PackageSource.Intune)
                                    {
                                        // Republish takes precedence: when RepublishProduct is
                                        // set, RecreateDetection is not acted on for this update
                                        // in this pass. The content is uploaded again onto the
                                        // existing app.
                                        await UpdateIntuneUpdateContent(intuneUpdate, currentFlags, alreadyPublishedUpdate, notifier).ConfigureAwait(false);
                                    }
                                    else
                                    {
                                        await UpdateIntuneCustomUpdateContent(intuneUpdate, currentFlags, alreadyPublishedUpdate, notifier).ConfigureAwait(false);
                                    }
                                }
                                else if (isAlreadyPublished && currentFlags?.RecreateDetection == true)
                                {
                                    // Create new detection
                                    _logger?.LogInformation(My.Resources.Resources.Info_RecreatingDetectionScriptRequested + " [" + intuneUpdate.Sdp.Title + "]");

                                    // Requirements are replaced right after detection on the same
                                    // published app.
                                    var detection = GetIntuneDetectionRules(intuneUpdate, publishedIntuneObjectType);
                                    // Requirements are built together with detection, so both come
                                    // from the same package state.
                                    var requirement = GetIntuneRequirementRules(intuneUpdate);

                                    // Detection is replaced before requirements, and both target
                                    // the same existing app.
                                    await _intuneService.UpdateDetectionAsync(alreadyPublishedUpdate, detection).ConfigureAwait(false);
                                    await _intuneService.UpdateRequirementsAsync(alreadyPublishedUpdate, requirement).ConfigureAwait(false);

                                    // Clears the flag so detection is not rebuilt again on the
                                    // next sync.
                                    SynchronizationHelper.ResetIntuneRecreateDetectionFlag(_coreSettingsService, intuneUpdate, publishedIntuneObjectType, _tenant.Id);
                                }

                                // If not already published, we need to create the update
                                if (isAlreadyPublished == false)
                                {
                                    // Of all matching superseded apps, the most recently created
                                    // one is kept as the app to replace. Example: apps A and B
                                    // both match and B was created later, so both go into
                                    // supersededUpdates and B is replaced.
                                    Win32LoBApp publishedUpdate = null; // contains the latest superseded app
                                    var supersededUpdates = new List<Win32LoBApp>(); // contains all superseded apps

                                    // Check if it supersedes other updates
                                    if (intuneUpdate.Sdp.SupersededPackages != null && intuneUpdate.Sdp.SupersededPackages.Count > 0)
                                    {
                                        // Runs only when the package lists superseded packages.
                                        // Each published app is tested against each superseded
                                        // GUID, with ConfigId taken into account.
                                        foreach (var previousRelease in alreadyPublishedPackages)
                                        {
                                            try
                                            {
                                                string updateGuid;
                                                if (source == Enums.PackageSource.Intune)
                                                {
                                                    updateGuid = IntuneSynchronizationHelper.ExtractFirstUpdateGuid(previousRelease.notes,
                                                        _logger);
                                                }
                                                else
                                                {
                                                    updateGuid = IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(previousRelease.notes,
                                                        _logger);
                                                }

                                                if (!string.IsNullOrEmpty(updateGuid))
                                                {
                                                    var publishedUpdateGuid = new Guid(updateGuid);
                                                    foreach (var supersededGuid in intuneUpdate.Sdp.SupersededPackages)
                                                    {
                                                        try
                                                        {
                                                            if (IntuneConfigurationIdentityResolver.IsSupersededMatch(
                                                                    supersededGuid,
                                                                    intuneUpdate.MatchingSearchPattern.ConfigId,
                                                                    publishedUpdateGuid))
                                                            {
                                                                supersededUpdates.Add(previousRelease);
                                                                if (publishedUpdate == null)
                                                                {
                                                                    publishedUpdate = previousRelease;
                                                                }
                                                                else
                                                                {
                                                                    // If there are multiple matching superseeded packages, the last publishedUpdate will be replaced with the latest one.
                                                                    if (DateTime.Compare(previousRelease.createdDateTime, publishedUpdate.createdDateTime) > 0)
                                                                    {
                                                                        publishedUpdate = previousRelease;
                                                                    }
                                                                }
                                                                // Stops after the first matching superseded GUID, so
                                                                // each published app is added to supersededUpdates
                                                                // at most once.
                                                                break;
                                                            }
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            _logger?.LogException("while searching for a previous release of " + previousRelease.displayName, ex);
                                                        }
                                                    }
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // Reached when GUID extraction or parsing throws for
                                                // this app. The app is left out of superseded
                                                // matching, and the search goes on.
                                                _logger?.LogException(": " + previousRelease.displayName + " does not seem to have been published by RallaTix (Notes field does not contain a GUID). ", ex);
                                            }
                                        }
                                    }

                                    // A superseded app was found, so this package replaces it
                                    // rather than creating a new app.
                                    if (publishedUpdate != null)
                                    {
                                        // A per-product override replaces the tenant settings
                                        // entirely, not field by field.
                                        var applicablePublishingOptions = intuneUpdate.MatchingSearchPattern.PublishingOptionsOverride ?? _tenant.PublishingSettings;

                                        var postponedPackagesFolder = IntunePostponedBinaryHelper.ResolveIntunePostponedBinariesFolder(
                                            source, true, _tenant.Id
                                        );

                                        // The delay is counted in days, and it is 0 when delaying
                                        // is off.
                                        var updateDelay = applicablePublishingOptions.DelayUpdates ? applicablePublishingOptions.UpdateDelayRange : 0;
                                        // TimeSpan.Days truncates, so 3.9 days counts as 3.
                                        // Example: with a delay of 7, age 3 is cached and age 7
                                        // goes on to the update.
                                        var packageAgeInDays = DateTime.Now.ToUniversalTime().Subtract(intuneUpdate.CatalogCreationDate).Days;

                                        _logger?.LogDebug(
                                            $"Delay evaluation for the Intune update {intuneUpdate.MatchingSearchPattern.Product}: " +
                                            $"effective delay {updateDelay} day(s) " +
                                            $"({(intuneUpdate.MatchingSearchPattern.PublishingOptionsOverride != null ? "per-product override" : "tenant setting")}), " +
                                            $"catalog release date {intuneUpdate.CatalogCreationDate:u}, package age {packageAgeInDays} day(s).");

                                        // A package already cached for this configuration is not
                                        // cached again. The user is told when it will resume, and
                                        // the package is skipped. The finally block still runs on
                                        // continue.
                                        if (IntunePostponedBinaryHelper.IsAlreadyPostponed(postponedPackagesFolder, intuneUpdate.Sdp.PackageId, intuneUpdate.MatchingSearchPattern.ConfigId, _logger))
                                        {
                                            _logger?.LogInformation(intuneUpdate.MatchingSearchPattern.Product + " is already cached for later publishing.");
                                            SynchronizationHelper.NotifyDelayedProduct(intuneUpdate, notifier, IntunePostponedBinaryHelper.GetPostponedResumeTime(postponedPackagesFolder, intuneUpdate.Sdp.PackageId, intuneUpdate.MatchingSearchPattern.ConfigId, true, _tenant.PublishingSettings, _logger), _logger);
                                            continue;
                                        }

                                        // Package not already cached —
                                        // If it is within the delay range, cache it for later publishing; otherwise update it.
                                        if (updateDelay > 0 && packageAgeInDays < updateDelay)
                                        {
                                            // The resume date is computed from the current time,
                                            // not from the catalog date. The content is then
                                            // cached instead of being published now.
                                            var resumeDate = SynchronizationHelper.ComputeResumeDate(DateTime.Now, updateDelay);
                                            _logger?.LogInformation(
                                                $"The updating of the Intune update for {intuneUpdate.MatchingSearchPattern.Product} is delayed by {updateDelay} day(s). "
                                                + "Caching content for later publishing. Processing will resume after: " + resumeDate.ToShortDateString());
                                            await CacheIntunePostponedBinary(postponedPackagesFolder, intuneUpdate, ProductType.Third, notifier).ConfigureAwait(false);
                                        }
                                        else
                                        {
                                            // Update
                                            if (source == Enums.PackageSource.Intune)
                                            {
                                                // Replaces the newest superseded app found above
                                                // with the new package.
                                                await UpdateIntuneUpdate(intuneUpdate, currentFlags, publishedUpdate, notifier).ConfigureAwait(false);
                                            }
                                            else
                                            {
                                                await UpdateIntuneCustomUpdate(intuneUpdate, currentFlags, publishedUpdate, notifier).ConfigureAwait(false);
                                            }

                                            // Old superseded apps are deleted only when retention
                                            // deletion is on, the range is not negative, and this
                                            // publish succeeded. A failed upload never removes
                                            // older versions.
                                            if (applicablePublishingOptions.DeleteUpdates
                                                && applicablePublishingOptions.UpdateRetentionRange >= 0
                                                && intuneUpdate.SuccessfullyPublished)
                                            {
                                                var retentionRange = Convert.ToInt32(applicablePublishingOptions.UpdateRetentionRange);
                                                // The retention range, all matched superseded apps
                                                // and the replaced app's ID decide which apps are
                                                // deleted. Deletion follows the update.
                                                var appsToDelete = ResolveSupersededAppsToDelete(retentionRange, supersededUpdates, publishedUpdate.id, intuneUpdate.Sdp.Title, ProductType.Third, _logger);
                                                await DeleteSupersededApps(appsToDelete).ConfigureAwait(false);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // With no published or superseded app, there is nothing to
                                        // republish or re-detect, so any set flags are cleared,
                                        // and flags are read again only if one was cleared.
                                        var resetFlag = false;
                                        if (currentFlags?.RepublishProduct ?? false)
                                        {
                                            SynchronizationHelper.ResetIntuneRepublishProductFlag(_coreSettingsService, intuneUpdate, publishedIntuneObjectType, _tenant.Id);
                                            resetFlag = true;
                                        }

                                        if (currentFlags?.RecreateDetection ?? false)
                                        {
                                            SynchronizationHelper.ResetIntuneRecreateDetectionFlag(_coreSettingsService, intuneUpdate, publishedIntuneObjectType, _tenant.Id);
                                            resetFlag = true;
                                        }

                                        if (resetFlag)
                                        {
                                            currentFlags = _coreSettingsService
                                            .GetProductFlags(ProductType.Third, source, intuneUpdate.MatchingSearchPattern.ProductId.Value,
                                                _tenant.Id, intuneUpdate.MatchingSearchPattern.ConfigId);
                                        }


                                        // The update is not yet published and does not supersede any packages previously
                                        // published: Create and publish new update
                                        if (source == Enums.PackageSource.Intune)
                                        {
                                            // Uploads with no flags and no replaced app. A
                                            // non-null result is added to the published list, so
                                            // later packages in this batch that supersede it will
                                            // find it.
                                            var newPublishedUpdate = await CreateNewIntuneUpdate(intuneUpdate, currentFlags, notifier).ConfigureAwait(false);
                                            if (newPublishedUpdate != null)
                                            {
                                                alreadyPublishedPackages.Add(newPublishedUpdate);
                                            }
                                        }
                                        else
                                        {
                                            // Custom updates are created without product flags,
                                            // and the result is kept in the same way.
                                            var newPublishedUpdate = await CreateNewIntuneCustomUpdate(intuneUpdate, notifier).ConfigureAwait(false);
                                            if (newPublishedUpdate != null)
                                            {
                                                alreadyPublishedPackages.Add(newPublishedUpdate);
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                _logger?.LogWarning("Sync cancellation has been requested.");
                                // Ends the whole batch. The finally block below still runs first.
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            // Covers only this update's publishing step. The loop goes on with the
                            // next update.
                            _logger?.LogException("while processing an Intune update", ex);
                        }
                        finally
                        {
                            if (isAlreadyPublished)
                            {
                                alreadyPublishedUpdate = null;
                            }
                        }
                    }
                    else
                    {
                        _logger?.LogWarning("Sync cancellation has been requested.");
                        break;
                    }
                }
            }
            catch (ArgumentException ex)
            {
                // An ArgumentException that reaches here, such as a badly formed authority from
                // Connect, ends the rest of the batch. It is reported as an error notification for
                // the tenant.
                var notification = new Notification(TaskKind.AutomaticSync)
                {
                    Status = Enums.PublishingResult.Error,
                    Cause = Causes.InvalidFileDetails,
                    TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                    TenantId = _tenant.Id
                };
                var ErrorMessage = "An error occurred while connecting to Intune: " + ex.Message + ".";
                // An authority not in URI format gets a help reference added to both the
                // notification and the log.
                if (ex.ParamName == "authority" && ex.Message.Contains("should be in Uri format"))
                {
                    ErrorMessage += " Please see: https://docs.example/ui-doc-authority-uri-format";
                    _logger?.LogException("while connecting to Intune", ex, "https://docs.example/ui-doc-authority-uri-format");
                }
                else _logger?.LogException("while connecting to Intune", ex);
                notification.ErrorMessage = ErrorMessage;
                notifier.AddNotification(notification);
            }
            catch (MsalServiceException ex)
            {
                // MsalServiceException comes from token acquisition with Microsoft.Identity.Client
                // and is reported the same way as a connection error.
                var notification = new Notification(TaskKind.AutomaticSync)
                {
                    Status = Enums.PublishingResult.Error,
                    Cause = Causes.InvalidFileDetails,
                    TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName,
                    TenantId = _tenant.Id
                };
                var ErrorMessage = "An error occurred while connecting to Intune: " + ex.Message + ".";
                // An invalid client secret is spotted by its message text, and a registration help
                // reference is added.
                if (ex.Message.Contains("Invalid client secret is provided"))
                {
                    ErrorMessage += " Please see: https://docs.example/ui-doc-azure-app-registration-win32";
                    _logger?.LogException("while connecting to Intune", ex, "https://docs.example/ui-doc-azure-app-registration-win32");
                }
                else _logger?.LogException("while connecting to Intune", ex);
                notification.ErrorMessage = ErrorMessage;
                notifier.AddNotification(notification);
            }
            catch (Exception ex)
            {
                // Any other exception ending the batch is only logged, with no notification.
                _logger?.LogException("while connecting to Intune", ex);
            }
            finally
            {
                // Resets all update product flags for this source and tenant whether the batch
                // finished, was cancelled or failed.
                SynchronizationHelper.ResetAllIntuneUpdateProductFlags(_coreSettingsService, source, _tenant.Id);
            }

            // Reset all IntuneUpdating flag
            SynchronizationHelper.ResetAllIntuneUpdateProductFlags(_coreSettingsService, source, _tenant.Id);
        }

        /// <summary>
        /// Replaces an existing Intune update with a new package. The old app's name and notes GUID
        /// are logged, and the upload goes out as Win32App targeting the replaced app. A cached
        /// payload file is optional; the call in this file passes none.
        /// </summary>
        private async Task UpdateIntuneUpdate(Package newIntuneUpdate, ProductFlags currentFlags, Win32LoBApp replacedIntuneUpdate, Notificator notifier, FileInfo cachedPayloadFile = null)
        {
            var newPackageId = newIntuneUpdate.Sdp.PackageId;

            _logger?.LogInformation($"Updating Intune update: {replacedIntuneUpdate.displayName} [{IntuneSynchronizationHelper.ExtractFirstUpdateGuid(replacedIntuneUpdate.notes, _logger)}]" +
                $" with {newIntuneUpdate.Sdp.Title} [{newPackageId}]");

            await UploadIntuneApplication(_intuneService, IntuneObjectType.Win32App, newIntuneUpdate, currentFlags, replacedIntuneUpdate, notifier, cachedPayloadFile).ConfigureAwait(false);
        }

        /// <summary>
        /// Custom-source counterpart of UpdateIntuneUpdate. It reads the old GUID with the custom
        /// extractor and uploads as Win32CustomApp.
        /// </summary>
        private async Task UpdateIntuneCustomUpdate(Package newIntuneUpdate, ProductFlags currentFlags, Win32LoBApp replacedIntuneUpdate, Notificator notifier, FileInfo cachedPayloadFile = null)
        {
            var newPackageId = newIntuneUpdate.Sdp.PackageId;

            _logger?.LogInformation($"Updating Intune custom update: {replacedIntuneUpdate.displayName} [{IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(replacedIntuneUpdate.notes, _logger)}]" +
                $" with {newIntuneUpdate.Sdp.Title} [{newPackageId}]");

            await UploadIntuneApplication(_intuneService, IntuneObjectType.Win32CustomApp, newIntuneUpdate, currentFlags, replacedIntuneUpdate, notifier, cachedPayloadFile).ConfigureAwait(false);
        }

        /// <summary>
        /// Uploads content again onto the same existing app as Win32App, passing the current flags.
        /// </summary>
        private async Task UpdateIntuneUpdateContent(Package intuneUpdate, ProductFlags currentFlags, Win32LoBApp existingIntuneUpdate, Notificator notifier)
        {
            _logger?.LogInformation("Republishing Intune update: " + intuneUpdate.Sdp.Title);

            await UploadIntuneApplication(_intuneService, IntuneObjectType.Win32App, intuneUpdate, currentFlags, existingIntuneUpdate, notifier).ConfigureAwait(false);
        }

        /// <summary>
        /// Uploads content again onto the same existing app as Win32CustomApp.
        /// </summary>
        private async Task UpdateIntuneCustomUpdateContent(Package intuneUpdate, ProductFlags currentFlags, Win32LoBApp existingIntuneUpdate, Notificator notifier)
        {
            _logger?.LogInformation("Republishing Intune custom update: " + intuneUpdate.Sdp.Title);

            await UploadIntuneApplication(_intuneService, IntuneObjectType.Win32CustomApp, intuneUpdate, currentFlags, existingIntuneUpdate, notifier).ConfigureAwait(false);
        }

        /// <summary>
        /// Creates a new Win32App with no replaced app and null flags. The return value may be
        /// null, and the caller checks for that before adding it to its list.
        /// </summary>
        private async Task<Win32LoBApp> CreateNewIntuneUpdate(Package intuneUpdate, ProductFlags currentFlags, Notificator notifier)
        {
            _logger?.LogInformation("Creating new Intune update: " + intuneUpdate.Sdp.Title);

            return await UploadIntuneApplication(_intuneService, Enums.IntuneObjectType.Win32App, intuneUpdate, null, null, notifier).ConfigureAwait(false);

        }

        /// <summary>
        /// Creates a new Win32CustomApp. Its return value is handled the same way as
        /// CreateNewIntuneUpdate's.
        /// </summary>
        private async Task<Win32LoBApp> CreateNewIntuneCustomUpdate(Package intuneUpdate, Notificator notifier)
        {
            _logger?.LogInformation("Creating new Intune custom update: " + intuneUpdate.Sdp.Title);

            return await UploadIntuneApplication(_intuneService, Enums.IntuneObjectType.Win32CustomApp, intuneUpdate, null, null, notifier).ConfigureAwait(false);
        }
        #endregion

    }
}
