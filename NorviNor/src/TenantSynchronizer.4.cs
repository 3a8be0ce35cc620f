/*
 * Publishes one catalog or custom package to Intune as a Win32 app for a tenant, either creating a
 * new app or pushing new content into an existing one. UploadIntuneApplication downloads or reuses
 * the payload and validates it. It assembles the script runner, scripts, transforms, config and
 * extra files in a temporary folder, wraps them into an .intunewin package, then builds the Win32
 * app definition and sends it through the Intune service. After publishing it applies categories,
 * Enrollment Status Page links, assignments, role scope tags, requirements and dependencies, and
 * on a replacement it can carry forward or clean up the previous app's state. One Notification,
 * created at the start, is updated by each stage and handed to the notifier in a finally block,
 * while failures also go into the shared Result error messages.
 */
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.UpdateServices.Administration;
using AlroRex;
using AlroRex.Exceptions;
using AlroRex.Intune;
using AlroRex.Net;
using AlroRex.Net.Api;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Services.Interfaces;
using TallaLin.Setting.Common.Service.Interfaces;
using TallaLin.Setting.Tenant.Service;
using TallaLin.Setting.Tenant.Service.Interfaces;
using PelbeFen;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using NorviNor.Publishing;
using velveren.Logger;
using velveren.Logger.Extensions;
using velveren.ScriptRunner.Shared;
using Quartz;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using static AlroRex.Net.DownloadResult;
using static TordeNia.CatalogReturnCodes;
using static TordeNia.Intune.deviceAndAppManagementAssignmentTarget;
using Enum = PelbeFen.Enums;
namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        /// <summary>
        /// Uploads an application to Intune
        /// </summary>
        /// <param name="replacedIntuneObj">The previous Win32LoBApp package if it exists, otherwise null.</param>
        /// <param name="newIntuneObj">The IntuneObject package to process</param>
        /// <param name="notifier"><see cref="AppPublishedNotifier"/> object to store notifications</param>
        /// <param name="intuneObjType">Indicates the Intune object type in use</param>
        /// <param name="currentFlags">The republish flags of the product, if any</param>
        /// <param name="cachedPayloadFile">An already downloaded payload file, otherwise null.</param>
        /// <returns>The published Win32LoBApp, or null if nothing was published.</returns>
        private async Task<Win32LoBApp?> UploadIntuneApplication(Win32LoBApp? replacedIntuneObj, IntuneObject newIntuneObj, AppPublishedNotifier notifier, Enum.IntuneObjectType intuneObjType, ProductFlags? currentFlags, FileInfo? cachedPayloadFile)
        {
            // The notification starts as Failed with Cause Unknown, and only the end of the full
            // publishing path sets it to Successful. Any earlier exit, including an unsuccessful
            // download or a failed validation, leaves it reported as failed. publishedObj stays
            // null until content reaches Intune; once it is set it is returned even if a later
            // step throws and the notification ends up Failed.
            Notification? notification = null;
            Win32LoBApp? publishedObj = null;

            // The object type is reduced to Applications or Updates. That value then selects the
            // task kind, the description source, the install switch, the display name prefix, ADR
            // handling and which error field in Result receives messages.
            var productType = SynchronizationHelper.GetProductType(intuneObjType);

            // sourceType is read before the payload helper can replace newIntuneObj through its
            // ref parameter. The flag lookups and the choice between catalog and custom update
            // filtering further down therefore use the source of the object as it was passed in.
            var sourceType = newIntuneObj.Source;

            if (productType == Enum.ProductType.Applications)
            {
                // A null replacedIntuneObj means nothing was published before, so the task is
                // recorded as a new publish; otherwise it is recorded as an update of an existing
                // app. The updates branch below follows the same rule.
                var applicationTask = replacedIntuneObj == null ? Enum.TaskKind.NewAppPublished : Enum.TaskKind.AppUpdated;
                notification = new Notification(applicationTask, newIntuneObj, Enum.PublishingResult.Failed, Enum.Causes.Unknown);
            }
            else
            {
                var updateTask = replacedIntuneObj == null ? Enum.TaskKind.NewUpdatePublished : Enum.TaskKind.UpdateUpdated;
                notification = new Notification(updateTask, newIntuneObj, Enum.PublishingResult.Failed, Enum.Causes.Unknown);
            }

            // Tenant name and id are stamped before any work starts, so the notification can be
            // tied to its tenant whichever stage fails.
            notification.TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName;
            notification.TenantId = _tenant.Id;

            // The outer try/finally guarantees the notification is recorded and
            // SuccessfullyPublished is set. The inner try handles exceptions that escape the
            // packaging stages, such as folder creation, payload lookup, download or validation.
            // The nested tries further in give each packaging stage its own Cause and error text.
            try
            {
                try
                {
                    // tempFolder collects the package source tree: payload, script runner,
                    // scripts, config and extra files. intuneFolder receives the generated
                    // .intunewin. Both are disposed when this block ends, so the upload and every
                    // later use of their paths happen inside it.
                    using (var tempFolder = new DisposableFolder(_settings.TemporaryFolderLocation))
                    using (var intuneFolder = new DisposableFolder(_settings.TemporaryFolderLocation))
                    {
                        var update = newIntuneObj.Sdp.InstallableItems[0].OriginalSourceFile;
                        // newIntuneObj is passed by ref, so the helper may hand back a different
                        // object, and every later step works on that one. The returned
                        // descriptor's DestinationFile is where the payload must land inside
                        // tempFolder.
                        var payloadFile = SynchronizationHelper.GetPayloadFile(ref newIntuneObj, tempFolder.FullName, _velverenCatalogService, _velverenStorageService, _cancellationToken);

                        DownloadResult payload;
                        // A payload fetched earlier is copied over the destination with overwrite
                        // on, instead of being downloaded again. Its result is built by hand, with
                        // the origin marked as Nuget and the size taken from the cached file.
                        if (cachedPayloadFile != null)
                        {
                            cachedPayloadFile.CopyTo(payloadFile.DestinationFile.FullName, true);
                            payload = new DownloadResult
                            {
                                ContentSource = FileOrigin.Nuget,
                                Size = cachedPayloadFile.Length
                            };
                        }
                        else
                        {
                            // Without a cached file the download manager runs the job, and this
                            // thread blocks until it finishes before the result is read.
                            var downloadJob = _downloadMgr.RetrieveFile(payloadFile);
                            downloadJob.WaitForCompletion();
                            payload = downloadJob.Result;
                        }

                        // track redirected URI
                        if (payload.IsRedirected)
                        {
                            var redirectedURL = new Uri(payload.RedirectedURL);
                            // When the download followed a redirect, the final URL is added to the
                            // run's WebDownloads list under the pattern's vendor and product, as a
                            // local download target.
                            Result.WebDownloads.AddUniqueItem(new TordeNia.Internet.WebDownload(
                                newIntuneObj.MatchingSearchPattern.Vendor,
                                newIntuneObj.MatchingSearchPattern.Product,
                                redirectedURL,
                                TordeNia.Internet.WebDownload.DownloadTarget.Local
                                ));
                        }

                        // Only a Nuget origin maps to ContentSource.Nuget; every other origin is
                        // reported as PackageDefinition. Size and error text are copied even when
                        // the download failed, so a failed notification still carries the
                        // download's own error message.
                        notification.ChangeContentSource(payload.ContentSource == FileOrigin.Nuget ? Enum.ContentSource.Nuget : Enum.ContentSource.PackageDefinition);
                        notification.Size = payload.Size;
                        notification.ErrorMessage = payload.ErrorMessage;

                        // check if the payload download was successful
                        if (payload.IsSuccessful)
                        {
                            // check to see if we're dealing with a ZIP
                            bool isZipped = newIntuneObj.Sdp.IsZippedContent();

                            // check if the payload passes the validation steps
                            if (SynchronizationHelper.ValidatePayload(payloadFile, ref notification, _logger)
                                && (!isZipped || SynchronizationHelper.ValidateZip(new DirectoryInfo(tempFolder.FullName), payloadFile.DestinationFile.FullName, payloadFile, ref notification, _logger, true)))
                            {
                                // Copy digest hash metadata onto object
                                SynchronizationHelper.StampVerifiedSha1Digest(newIntuneObj, payloadFile, _logger);

                                // Getting here needs a successful download, a passing payload
                                // check and, for zipped content, a passing ZIP check. Both
                                // validators receive the notification by ref and can set its
                                // failure details. The SHA-1 digest has already been stamped onto
                                // the object. A failure while copying the script runner is caught
                                // at the end of this try, with Cause ScriptRunner and a fixed
                                // resource message without the exception text.
                                try
                                {
                                    // copy in the script scriptRunner with localized Privacy resources applied
                                    var cultureName = _tenant.OverrideEnduserNotificationLocalization ? _tenant.Id.ToString() : string.Empty;
                                    // The culture name is the tenant id when the tenant overrides
                                    // end-user notification localization, and empty otherwise. It
                                    // selects the localized Privacy resources placed beside the
                                    // script runner.
                                    SynchronizationHelper.CopyScriptRunner(tempFolder.FullName, cultureName, _logger);

                                    // Copying the pre/post scripts can sign them with the tenant's
                                    // certificate, honouring timestamping settings. Authenticode
                                    // signature errors are caught apart from other errors, but
                                    // both end with Cause PreAndPostScripts. The signature catch
                                    // always writes to the applications error field, whatever the
                                    // product type.
                                    try
                                    {
                                        // copy the script files (if they exist)
                                        SynchronizationHelper.CopyScriptFiles(newIntuneObj.MatchingSearchPattern, tempFolder.FullName, _tenant.PublishingSettings.CodeSigningCertificateThumbprint, _tenant.PublishingSettings.CodeSigningCertificateStoreName, _settings.TimestampServerUrl, _settings.EnforceTimestamping, _settings.TemporaryFolderLocation, _tenant.PublishingSettings.SignDetectionScripts, _downloadMgr, _certificateValidator, _settings.AdditionalContentRepository, _logger);

                                        // Transforms, config generation, additional content, the
                                        // logo and the reserved-file check all share this try. Any
                                        // failure in them becomes Cause FileDownload, with the
                                        // innermost exception's message in the notification.
                                        try
                                        {
                                            // copy in the transform files (if required)
                                            SynchronizationHelper.CopyTransformFiles(newIntuneObj, tempFolder.FullName, _settings.AdditionalContentRepository, _logger);

                                            // create the package
                                            var customActionArgs = new CustomActionArguments(ref newIntuneObj)
                                            {
                                                LogRetentionDays = _settings.ScriptrunnerLogRetentionDays,
                                                OrganizationName = !string.IsNullOrWhiteSpace(_tenant.OrganizationName) ? _tenant.OrganizationName : _settings.OrganizationName,
                                                MsiInstallationTimeout = _settings.IsScriptrunnerMsiMaxRuntimeEnabled ? _settings.ScriptrunnerMsiMaxRuntime : 0
                                            };

                                            // replace remote content source and include-exlcude tokens
                                            SynchronizationHelper.ReplaceScriptArgumentTokens(newIntuneObj, customActionArgs, _logger);

                                            // create config files 
                                            SynchronizationHelper.CreatePackageFile(newIntuneObj, tempFolder.FullName, customActionArgs, _logger);

                                            // copy in any additional files and folders
                                            if (newIntuneObj.MatchingSearchPattern.AdditionalFiles.Count > 0)
                                            {
                                                // Additional files and folders are copied only when
                                                // the pattern lists any. Both resolve sources
                                                // against the AdditionalContentRepository setting.
                                                SynchronizationHelper.CopyAdditionalFiles(newIntuneObj.MatchingSearchPattern.AdditionalFiles, tempFolder.FullName, _settings.AdditionalContentRepository, _logger);
                                            }
                                            if (newIntuneObj.MatchingSearchPattern.AdditionalFolders.Count > 0)
                                            {
                                                SynchronizationHelper.CopyAdditionalFolders(newIntuneObj.MatchingSearchPattern.AdditionalFolders, tempFolder.FullName, _settings.AdditionalContentRepository, _logger);
                                            }
                                            // A tenant that overrides the company logo uses its
                                            // own path even when that path is blank; the global
                                            // image path is used only without the override. A
                                            // blank or whitespace result copies no logo.
                                            var customizedCompanyLogoPath = _tenant.OverrideCompanyLogoPath ? _tenant.CompanyLogoPath : _settings.CompanyLogoImagePath;
                                            if (!string.IsNullOrWhiteSpace(customizedCompanyLogoPath))
                                            {
                                                SynchronizationHelper.CopyCompanyLogo(tempFolder.FullName, customizedCompanyLogoPath, _settings.AdditionalContentRepository, _logger);
                                            }

                                            // ensure the package root contains no multiples of ScriptRunner, .intunewin, package-config, or CatalogReturnCodes files
                                            SynchronizationHelper.EnsurePackageRootHasNoReservedFiles(tempFolder.FullName, _logger);

                                            // Everything from building the .intunewin up to the
                                            // final Intune call sits in this try. The package is
                                            // built by a blocking wait on CreateIntuneWinPackage,
                                            // with the script runner executable as the setup file.
                                            // Any failure here, including errors from Intune
                                            // create, assignment, dependency or ESP calls, ends in
                                            // the catch below. That catch reports the error as a
                                            // failure to create an IntuneWinFile.
                                            try
                                            {
                                                // assign the package back to the publisher and get back a zipped package
                                                var ipkgFinder = CreateIntuneWinPackage(tempFolder.FullName, "RallaTix-ScriptRunner.exe", intuneFolder.FullName).GetAwaiter().GetResult();
                                                _logger?.LogDebug("Evaluating applicable Inture ADRs");
                                                var appliedADRGuids = new List<Guid>();
                                                // ADR guids are only collected for updates on
                                                // tenants that have automatic deployment rules.
                                                // Applications and tenants without rules keep an
                                                // empty list. For them, no PmpAdrId markers are
                                                // added to the notes and no ADR-derived default
                                                // assignments are built for a new app.
                                                if (_tenant.AutomaticDeploymentRules.Any() && productType == Enum.ProductType.Updates)
                                                {
                                                    appliedADRGuids = IntuneADRHelper.GetADRIdsFromRuleEvaluation(newIntuneObj.Sdp, _tenant.AutomaticDeploymentRules, _logger);
                                                }

                                                //extract old Product ID from notes if it exists
                                                var oldProductId = string.Empty;
                                                // newProductId is the package id of what is
                                                // published now. notesProductId is read from the
                                                // previous app's notes with the extractor that
                                                // matches the object type. It stays empty when there
                                                // is no previous app or its notes are null.
                                                var newProductId = newIntuneObj.Sdp.PackageId.ToString();
                                                var notes = replacedIntuneObj?.notes;
                                                var notesProductId = string.Empty;
                                                if (notes != null)
                                                {
                                                    // The default case covers CustomUpdate and any other
                                                    // type. This mirrors the notes prefix chosen for the
                                                    // same types further down.
                                                    switch (intuneObjType)
                                                    {
                                                        case Enum.IntuneObjectType.Application:
                                                            notesProductId = IntuneSynchronizationHelper.ExtractFirstAppGuid(notes, _logger);
                                                            break;
                                                        case Enum.IntuneObjectType.CustomApplication:
                                                            notesProductId = IntuneSynchronizationHelper.ExtractFirstCustomAppGuid(notes, _logger);
                                                            break;
                                                        case Enum.IntuneObjectType.Update:
                                                            notesProductId = IntuneSynchronizationHelper.ExtractFirstUpdateGuid(notes, _logger);
                                                            break;
                                                        default:
                                                            notesProductId = IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(notes, _logger);
                                                            break;
                                                    }
                                                }

                                                //Handle republish flag if they don't match
                                                var republishFlag = currentFlags?.RepublishProduct;
                                                // Only an explicit true flag can trigger the reset,
                                                // because the inner test also needs a non-null flag.
                                                // Example: a product flagged for republish has id A
                                                // in its old notes while the catalog now offers id
                                                // B. Its flag is cleared and currentFlags is read
                                                // again. If the stored flags no longer ask for
                                                // republish, the create path is taken instead of
                                                // refreshing the old content.
                                                if (republishFlag == null || republishFlag.Value)
                                                {
                                                    if ((newProductId ?? "") != (notesProductId ?? "") && republishFlag != null)
                                                    {
                                                        _logger?.LogWarning($"{newIntuneObj.MatchingSearchPattern.Product} is marked for republish, but a newer version is in the catalog. The latest version will be published - {newIntuneObj.Sdp.Title}");
                                                        SynchronizationHelper.ResetIntuneRepublishProductFlag(_coreSettingsService, newIntuneObj, intuneObjType, _tenant.Id);
                                                        // Reading the flags again uses ProductId.Value, so
                                                        // the pattern must carry a product id whenever this
                                                        // reset happens.
                                                        currentFlags = _coreSettingsService.GetProductFlags(productType, sourceType, newIntuneObj.MatchingSearchPattern.ProductId.Value, _tenant.Id, newIntuneObj.MatchingSearchPattern.ConfigId);
                                                    }
                                                }
                                                //Build Notes Var
                                                if (intuneObjType == Enum.IntuneObjectType.Application)
                                                {
                                                    // The notes start with a type prefix and the package
                                                    // id, and any ADR markers follow with no separator.
                                                    // Example: an update with package id P and rules G1
                                                    // and G2 gives PmpUpdateId:PPmpAdrId:G1PmpAdrId:G2.
                                                    // The superseded-update cleanup later cuts notes at
                                                    // the first PmpAdrId: to get back PmpUpdateId:P.
                                                    oldProductId = $"PmpAppId:{newProductId}";
                                                }
                                                else if (intuneObjType == Enum.IntuneObjectType.CustomApplication)
                                                {
                                                    oldProductId = $"PmpCustomAppId:{newProductId}";
                                                }
                                                else if (intuneObjType == Enum.IntuneObjectType.Update)
                                                {
                                                    oldProductId = $"PmpUpdateId:{newProductId}";
                                                    if (appliedADRGuids.Any())
                                                    {
                                                        foreach (var guid in appliedADRGuids)
                                                        {
                                                            oldProductId += $"PmpAdrId:{guid}";
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // Custom updates, and any type not matched above,
                                                    // get the same ADR marker suffix as catalog updates,
                                                    // one marker per applied rule.
                                                    oldProductId = $"PmpCustomUpdateId:{newProductId}";
                                                    if (appliedADRGuids.Any())
                                                    {
                                                        foreach (var guid in appliedADRGuids)
                                                        {
                                                            oldProductId += $"PmpAdrId:{guid}";
                                                        }
                                                    }
                                                }


                                                //Assume its an upgrade and not a new install, so replace old PMP Guid
                                                if (replacedIntuneObj != null && _tenant.PublishingSettings.DeleteApplications)
                                                {
                                                    // On a replacement, when the tenant's own
                                                    // PublishingSettings delete applications, the
                                                    // previous notes are kept and only the old id is
                                                    // swapped for the new one. The string built above is
                                                    // then discarded. Any other text in the old notes
                                                    // survives, including earlier ADR markers. Example:
                                                    // old notes PmpAppId:A become PmpAppId:B. This test
                                                    // reads the tenant settings, not the per-product
                                                    // override resolved below.
                                                    oldProductId = notes.Replace(notesProductId, newProductId);
                                                }

                                                var inStallBehaviorSwitch = string.Empty;

                                                if (productType == Enum.ProductType.Applications)
                                                {
                                                    // Applications install with the InstallPackage
                                                    // switch and updates with UpdatePackage. Uninstall
                                                    // always uses the UninstallPackage switch set on the
                                                    // app definition.
                                                    inStallBehaviorSwitch = "RallaTix-ScriptRunner.exe /InstallPackage";
                                                }
                                                else
                                                {
                                                    inStallBehaviorSwitch = "RallaTix-ScriptRunner.exe /UpdatePackage";
                                                }

                                                // Create an IntuneWinAppUtil object instance with our package objects
                                                _logger?.LogDebug("Creating Win32LobApp");

                                                //Determine what the customized or global publishing options are
                                                var publishingOptions = newIntuneObj.MatchingSearchPattern.PublishingOptionsOverride;
                                                // A per-pattern override replaces the tenant's
                                                // publishing settings as a whole, with no
                                                // field-by-field merge. Every later Resolve* call
                                                // and option read therefore comes from exactly one
                                                // of the two objects.
                                                if (publishingOptions == null)
                                                {
                                                    publishingOptions = _tenant.PublishingSettings;
                                                }

                                                var publishingOptionsInUse = publishingOptions;

                                                //AB#54344 — resolve which catalog return codes apply for this product:
                                                //  0=catalog, 1=customer(legacy single Win32 app), 2=unique path/config-id override.
                                                var resolvedReturnCodes = CatalogReturnCodes.ResolveForPublish(
                                                    newIntuneObj.MatchingSearchPattern.ReturnCodes,
                                                    replacedIntuneObj?.returnCodes?.Any() == true,
                                                    newIntuneObj.Sdp,
                                                    productType,
                                                    sourceType);

                                                _logger?.LogDebug($"Return codes for {newIntuneObj.Sdp.Title} come from: {resolvedReturnCodes.Tier}");

                                                Win32LobAppReturnCode[] returnCodes;
                                                // Both named catalog tiers convert the codes the
                                                // resolver returned. The legacy reuse tier copies
                                                // the previous app's array as it is; the resolver
                                                // was told beforehand whether that array exists and
                                                // is non-empty. Every other tier falls back to the
                                                // Win32LoBApp default codes.
                                                switch (resolvedReturnCodes.Tier)
                                                {
                                                    case CatalogReturnCodes.PublishTier.RaldaVio:
                                                    case CatalogReturnCodes.PublishTier.RaldaVioCustom:
                                                        returnCodes = GetCustomerReturnCodes(resolvedReturnCodes.ReturnCodes);
                                                        break;
                                                    case CatalogReturnCodes.PublishTier.CustomerReuseLegacy:
                                                        returnCodes = replacedIntuneObj.returnCodes;
                                                        break;
                                                    default:
                                                        returnCodes = Win32LoBApp.GetDefaultReturnCodes();
                                                        break;
                                                }

                                                // Only applications can be featured, and updates are
                                                // always false. For a replacement the old app's
                                                // featured flag wins over the pattern's, so a flag
                                                // set by hand in Intune is carried over.
                                                var isFeatured = productType == Enum.ProductType.Applications && (replacedIntuneObj != null ? replacedIntuneObj.isFeatured : newIntuneObj.MatchingSearchPattern.IsFeatured);

                                                // The definition is filled from the SDP, the pattern
                                                // and the built package. Both architecture fields
                                                // come from the same service call made twice. Free
                                                // disk space is the .intunewin size in megabytes
                                                // cast to int, so any fraction is dropped. Restart
                                                // behaviour follows return codes. Both the
                                                // information and privacy URLs read
                                                // DisplayInfoCollection[0], which must exist.
                                                // allowAvailableUninstall stays on once the old app
                                                // had it, even when the current options turn it off.
                                                var win32LobApp = new Win32LoBApp
                                                {
                                                    applicableArchitectures = _applicableArchitectureService.CreateFromPackage(newIntuneObj).SupportedArchitectures,
                                                    allowedArchitectures = _applicableArchitectureService.CreateFromPackage(newIntuneObj).SupportedArchitectures,
                                                    description = productType == Enum.ProductType.Applications ? SynchronizationHelper.GetDescriptionFromApp(newIntuneObj).ApplyNamingConvention(newIntuneObj, _logger) : newIntuneObj.Sdp.Description.ApplyNamingConvention(newIntuneObj, _logger),
                                                    detectionRules = GetIntuneDetectionRules(newIntuneObj, intuneObjType),
                                                    displayName = $"{(productType == Enum.ProductType.Updates ? "Update for " : "")}{newIntuneObj.Sdp.Title}",
                                                    displayVersion = newIntuneObj.Sdp.Title.ExtractReleaseNumber(),
                                                    fileName = ipkgFinder.FileName,
                                                    notes = oldProductId,
                                                    minimumFreeDiskSpaceInMB = (int)FileSystem.ConvertBytesToMegabytes(new FileInfo(ipkgFinder.IntuneWinFilePath).Length),
                                                    installCommandLine = inStallBehaviorSwitch,
                                                    installExperience = new InstallExperience
                                                    {
                                                        runAsAccount = ResolveInstallRunAsAccountType(newIntuneObj.MatchingSearchPattern.AppInstallBehavior),
                                                        deviceRestartBehavior = InstallExperience.Win32LobAppRestartBehavior.basedOnReturnCode,
                                                        maxRunTimeInMinutes = ResolveWin32MaxRunTime(replacedIntuneObj, publishingOptionsInUse)
                                                    },
                                                    informationUrl = newIntuneObj.MatchingSearchPattern.DisplayInfoCollection[0].Documentation,
                                                    isFeatured = isFeatured,
                                                    privacyInformationUrl = newIntuneObj.MatchingSearchPattern.DisplayInfoCollection[0].Privacy,
                                                    minimumSupportedOperatingSystem = new MinimumSupportedOperatingSystem
                                                    {
                                                        v10_1607 = true
                                                    },
                                                    publisher = newIntuneObj.MatchingSearchPattern.Vendor,
                                                    returnCodes = returnCodes,
                                                    setupFilePath = ipkgFinder.SetupFile,
                                                    uninstallCommandLine = "RallaTix-ScriptRunner.exe /UninstallPackage",
                                                    allowAvailableUninstall = publishingOptionsInUse.AllowAvailableUninstall || replacedIntuneObj?.allowAvailableUninstall == true
                                                };

                                                _logger?.LogDebug("Applying Intune naming convention");
                                                // Display name precedence: an explicit Intune naming
                                                // convention first, then for a configuration its
                                                // custom name or configuration name appended,
                                                // otherwise the title-based default. Example: an
                                                // update titled Tool 1.2 whose configuration is
                                                // named Pilot becomes Update for Tool 1.2 - Pilot.
                                                if (!string.IsNullOrEmpty(newIntuneObj.MatchingSearchPattern.IntuneNamingConvention))
                                                {
                                                    // if the package has a naming convention, update the display name to reflect it
                                                    win32LobApp.displayName = newIntuneObj.ApplyNamingConvention(_logger);
                                                    _logger?.LogInformation($"New name after applying naming convention: {win32LobApp.displayName}");
                                                }
                                                else if (newIntuneObj.MatchingSearchPattern.ConfigId is { } configIdValue)
                                                {
                                                    //when publishing a configuration and there's not a Naming Convention, include Customized Name/Config Name in the Display Name
                                                    var customName = !string.IsNullOrWhiteSpace(newIntuneObj.MatchingSearchPattern.CustomName) ? newIntuneObj.MatchingSearchPattern.CustomName : newIntuneObj.MatchingSearchPattern.ConfigurationName;
                                                    if (!string.IsNullOrWhiteSpace(customName))
                                                    {
                                                        win32LobApp.displayName = $"{(productType == Enum.ProductType.Updates ? "Update for " : "")}{newIntuneObj.Sdp.Title} - {customName}";
                                                        _logger?.LogInformation($"Configuration has no explicit Intune naming convention; defaulted displayName to: {win32LobApp.displayName}");
                                                    }
                                                }

                                                // The title is taken after naming rules are applied,
                                                // so the notification shows the final Intune display
                                                // name.
                                                notification.Title = win32LobApp.displayName;

                                                // Here we will get the icon displayed in Intune for this application 
                                                byte[] iconBytes;
                                                // The icon is fetched with its own temporary
                                                // download folder, which is disposed right after.
                                                // iconBytes may be null, and then no icon is
                                                // attached or updated.
                                                using (var tempFolderDownload = new DisposableFolder(_settings.TemporaryFolderLocation))
                                                {
                                                    iconBytes = SynchronizationHelper.GetIconBytes(newIntuneObj, tempFolder.FullName, tempFolderDownload, _downloadMgr, Result.WebDownloads, _velverenStorageService, _cancellationToken, _settings.AdditionalContentRepository, _logger);
                                                }

                                                // For replacements whose options copy requirements,
                                                // the old app's minimum CPU speed, memory and
                                                // processor count are carried over only when they
                                                // are positive. A different minimum OS object
                                                // replaces the 1607 baseline.
                                                if (ResolveCopyRequirements(publishingOptionsInUse, productType) && replacedIntuneObj != null)
                                                {
                                                    if (replacedIntuneObj.minimumCpuSpeedInMHz > 0)
                                                        win32LobApp.minimumCpuSpeedInMHz = replacedIntuneObj.minimumCpuSpeedInMHz;
                                                    if (replacedIntuneObj.minimumMemoryInMB > 0)
                                                        win32LobApp.minimumMemoryInMB = replacedIntuneObj.minimumMemoryInMB;
                                                    if (replacedIntuneObj.minimumNumberOfProcessors > 0)
                                                        win32LobApp.minimumNumberOfProcessors = replacedIntuneObj.minimumNumberOfProcessors;
                                                    if (!win32LobApp.minimumSupportedOperatingSystem.Equals(replacedIntuneObj.minimumSupportedOperatingSystem))
                                                        win32LobApp.minimumSupportedOperatingSystem = replacedIntuneObj.minimumSupportedOperatingSystem;
                                                    // When the old app specifies a minimum Windows
                                                    // release, it is copied and the OS object is reset
                                                    // to an empty MinimumSupportedOperatingSystem. This
                                                    // drops the 1607 baseline set earlier, so only the
                                                    // release value remains.
                                                    if (!string.IsNullOrWhiteSpace(replacedIntuneObj.minimumSupportedWindowsRelease))
                                                    {
                                                        win32LobApp.minimumSupportedWindowsRelease = replacedIntuneObj.minimumSupportedWindowsRelease;
                                                        win32LobApp.minimumSupportedOperatingSystem = new MinimumSupportedOperatingSystem();
                                                    }
                                                }

                                                // Updates get their requirement rules after the copy
                                                // above. The custom-requirements step further down
                                                // appends the old app's rules to these, and the
                                                // combined array replaces the app's requirements.
                                                if (productType == Enum.ProductType.Updates)
                                                {
                                                    win32LobApp.requirementRules = GetIntuneRequirementRules(newIntuneObj);
                                                }
                                                if (iconBytes != null)
                                                {
                                                    win32LobApp.largeIcon = new MimeContent
                                                    {
                                                        type = "image/png",
                                                        value = iconBytes
                                                    };
                                                }

                                                // Republish mode keeps the existing app. Only its
                                                // content is replaced, the stored encryption key and
                                                // IV for its id are overwritten, and the featured
                                                // flag and icon are patched one by one. The Win32
                                                // definition built above is not sent in this mode,
                                                // so its name, notes, return codes and requirements
                                                // do not reach Intune here; it still supplies
                                                // displayName for later logs.
                                                if (currentFlags?.RepublishProduct == true)
                                                {
                                                    publishedObj = replacedIntuneObj;
                                                    //In republish mode, update existing
                                                    await _intuneService.SetApplicationContentAsync(ipkgFinder.IntuneWinFilePath, ipkgFinder, replacedIntuneObj).ConfigureAwait(false);
                                                    _encryptionInfo.PackageEncryptionInfos.UpdateItem(new Guid(publishedObj.id), ipkgFinder.EncryptionKey, ipkgFinder.InitializationVector);

                                                    // This compares the old app against the pattern's
                                                    // featured flag, not against the isFeatured value
                                                    // computed earlier, which preferred the old app's
                                                    // own setting.
                                                    if (productType == Enum.ProductType.Applications && replacedIntuneObj.isFeatured != newIntuneObj.MatchingSearchPattern.IsFeatured)
                                                    {
                                                        await _intuneService.UpdateApplicationPropertiesAsync(publishedObj, new Dictionary<string, string> { { "isFeatured", $"{newIntuneObj.MatchingSearchPattern.IsFeatured}" } }).ConfigureAwait(false);
                                                    }

                                                    if (iconBytes != null)
                                                    {
                                                        await _intuneService.UpdateApplicationIconAsync(replacedIntuneObj, new MimeContent
                                                        {
                                                            type = "image/png",
                                                            value = iconBytes
                                                        }).ConfigureAwait(false);
                                                    }
                                                }
                                                else
                                                {
                                                    _logger?.LogInformation("Sending application to Intune server.");
                                                    // The create path uploads the .intunewin together
                                                    // with the full definition and uses the returned
                                                    // object as the published app.
                                                    var createApplicationResult = await _intuneService.CreateApplicationAsync(ipkgFinder.IntuneWinFilePath, ipkgFinder, win32LobApp).ConfigureAwait(false);
                                                    publishedObj = createApplicationResult;
                                                    if (publishedObj != null && _allPublishedPackages != null)
                                                    {
                                                        _allPublishedPackages.Add(publishedObj); // The results here are processed on main thread.  It's important we use this tracked object instead of fetching the updated win32 app, which can be out of date by the time we check this object.
                                                    }

                                                    // Win32AppId is only filled on the create path;
                                                    // republish mode does not set it here.
                                                    notification.Win32AppId = publishedObj.id;

                                                    // A new app adds a fresh encryption record under its
                                                    // id, while republish updates the existing record.
                                                    // Both store the key and IV produced with this
                                                    // package.
                                                    _encryptionInfo.PackageEncryptionInfos.AddItem(new PackageEncryptionInfo(new Guid(publishedObj.id), ipkgFinder.EncryptionKey, ipkgFinder.InitializationVector));
                                                }

                                                // Configuration identity tracking receives a
                                                // null-safe id, so it is called even when
                                                // publishedObj is null.
                                                NorviNor.Publishing.IntuneConfigurationTrackingWriter.TryTrackIntuneConfigurationIdentity(
                                                    _productConfigurationTrackingRepository, newIntuneObj, productType, publishedObj?.id, _tenant.Id, _logger);

                                                // The thread is blocked for two seconds between
                                                // publishing and the follow-up category, ESP and
                                                // assignment calls that target the new app id.
                                                Thread.Sleep(2000);

                                                // Assign the create application to any necessary categories
                                                var numCategories = newIntuneObj.MatchingSearchPattern.IntuneCategoryIDs.Count;
                                                // Each category is assigned separately. A failure is
                                                // written to the Result error for the product type
                                                // and logged, and the loop goes on, so one failing
                                                // category never fails the publish. The log reads 1
                                                // category or 3 categories.
                                                if (numCategories > 0)
                                                {
                                                    _logger?.LogInformation($"Assigning {numCategories} categor{(numCategories == 1 ? "y" : "ies")} to {newIntuneObj.Sdp.Title}");
                                                    foreach (var categoryId in newIntuneObj.MatchingSearchPattern.IntuneCategoryIDs)
                                                    {
                                                        try
                                                        {
                                                            await _intuneService.AssignAppCategoryAsync(publishedObj.id, categoryId).ConfigureAwait(false);
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            if (productType == Enum.ProductType.Applications)
                                                            {
                                                                Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                            }
                                                            else
                                                            {
                                                                Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                            }

                                                            _logger?.LogError($"An error occurred while assigning categories to an App: {ex.Message}");
                                                        }

                                                    }
                                                }

                                                // Assign the created application to any necessary EspIDs
                                                var numEspIDs = newIntuneObj.MatchingSearchPattern.IntuneAppEspIDs.Count;
                                                // ESP assignment works like categories: one call per
                                                // profile id, with each failure recorded and logged
                                                // without stopping the loop.
                                                if (numEspIDs > 0)
                                                {
                                                    _logger?.LogInformation($"Assigning {newIntuneObj.Sdp.Title} to {numEspIDs} Enrollment Status Pag{(numEspIDs == 1 ? "e" : "es")}");
                                                    foreach (var espProfileId in newIntuneObj.MatchingSearchPattern.IntuneAppEspIDs)
                                                    {
                                                        try
                                                        {

                                                            await _intuneService.AddAppToEsp(publishedObj.id, espProfileId).ConfigureAwait(false);
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            if (productType == Enum.ProductType.Applications)
                                                            {
                                                                Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                            }
                                                            else
                                                            {
                                                                Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                            }

                                                            _logger?.LogError($"An error occurred while assigning an application to an Enrollment Status Page profile. {ex.Message}");
                                                        }

                                                    }
                                                }

                                                // here we need to check if we have any assignments set to make available with a dueDateTime, we need
                                                //  to enforce the date configured in the sdp.
                                                foreach (var item in newIntuneObj.MatchingSearchPattern.IntuneAssignments.Items)
                                                {
                                                    // The null-conditional calls skip assignments
                                                    // without settings or install-time settings. The
                                                    // pattern's assignment objects are changed in place
                                                    // before both assignment branches below read them.
                                                    item.settings?.installTimeSettings?.SetToFixeDate();
                                                }

                                                //it's a new app, so we get the group assignment from Tenant settings
                                                if (replacedIntuneObj == null)
                                                {
                                                    // A new app has no old assignments to carry. For
                                                    // updates on tenants with ADRs, the default set
                                                    // comes from the ADR ids evaluated earlier;
                                                    // otherwise it starts empty.
                                                    MobileAppAssignmentCollection defaultAssignmentCollection = new MobileAppAssignmentCollection();
                                                    if (productType == Enum.ProductType.Updates && _tenant.AutomaticDeploymentRules.Any())
                                                    {
                                                        defaultAssignmentCollection = IntuneADRHelper.GetAssignmentsFromADRIds(appliedADRGuids, _tenant.AutomaticDeploymentRules, _logger);
                                                    }

                                                    // When the pattern defines assignments,
                                                    // ResolveAssignmentsToPublish merges them with the
                                                    // defaults and splits the result by source. Updates
                                                    // send the Default group first, and every product
                                                    // type then sends the Override group. Each Intune
                                                    // response becomes a notification entry tagged with
                                                    // the source it was sent under.
                                                    if (newIntuneObj.MatchingSearchPattern.IntuneAssignments.Items.Any())
                                                    {
                                                        //apply group assignments from SDP, but replace and predefined Group assignments
                                                        var sdpAssignments = IntuneADRHelper.ResolveAssignmentsToPublish(
                                                            defaultAssignmentCollection,
                                                            newIntuneObj.MatchingSearchPattern.IntuneAssignments,
                                                            _logger);

                                                        if (productType == Enum.ProductType.Updates)
                                                        {
                                                            // Assign Available
                                                            var responses = await _intuneService.AddAssignment(publishedObj.id, sdpAssignments[Enum.IntuneAssignmentSource.Default]).ConfigureAwait(false);
                                                            foreach (var response in responses)
                                                            {
                                                                notification.IntuneAssignments.Add(new Notification.IntuneAssignment(response.target.groupName, response.intent.ToString(), Enum.IntuneAssignmentSource.Default, response.target.TargetType));
                                                            }
                                                        }

                                                        // Assign Required
                                                        var res = await _intuneService.AddAssignment(publishedObj.id, sdpAssignments[Enum.IntuneAssignmentSource.Override]).ConfigureAwait(false);
                                                        foreach (var response in res)
                                                        {
                                                            notification.IntuneAssignments.Add(new Notification.IntuneAssignment(response.target.groupName, response.intent.ToString(), Enum.IntuneAssignmentSource.Override, response.target.TargetType));
                                                        }

                                                    }
                                                    else if (productType == Enum.ProductType.Updates && defaultAssignmentCollection.Items.Any())
                                                    {
                                                        //this is an APPX update, apply ADR group assignments from the tenant settings.
                                                        var assignmentResults = await _intuneService.AddAssignment(publishedObj.id, defaultAssignmentCollection).ConfigureAwait(false);
                                                        // Without pattern assignments, only ADR defaults are
                                                        // sent, tagged as Default. A new application with no
                                                        // pattern assignments gets no assignments at all.
                                                        foreach (var response in assignmentResults)
                                                        {
                                                            notification.IntuneAssignments.Add(new Notification.IntuneAssignment(response.target.groupName, response.intent.ToString(), Enum.IntuneAssignmentSource.Default, response.target.TargetType));
                                                        }
                                                    }

                                                    //If needed, update security tags
                                                    if (newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs.Any())
                                                    {
                                                        // Role scope tags are applied to a new app only when
                                                        // the pattern lists some.
                                                        await UpdateAppRoleScopeTags(publishedObj, newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs).ConfigureAwait(false);
                                                    }
                                                }
                                                else
                                                {
                                                    // For a replacement, the pattern's role scope tags
                                                    // and the old app's tags are combined. The old app
                                                    // is read from Intune by id rather than taken from
                                                    // replacedIntuneObj. Duplicates are removed before
                                                    // the update, and nothing is sent when both lists
                                                    // are empty.
                                                    var rolesToSet = new List<string>();
                                                    if (newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs != null && newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs.Any())
                                                    {
                                                        rolesToSet.AddRange(newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs);
                                                    }

                                                    //Get all the existing roles old app
                                                    var r = await _intuneService.GetApplicationByIdAsync(replacedIntuneObj.id).ConfigureAwait(false);
                                                    if (r.roleScopeTagIds != null && r.roleScopeTagIds.Any())
                                                    {
                                                        rolesToSet.AddRange(r.roleScopeTagIds);
                                                    }

                                                    if (rolesToSet.Any())
                                                    {
                                                        await UpdateAppRoleScopeTags(publishedObj, rolesToSet.Distinct().ToList()).ConfigureAwait(false);
                                                    }

                                                    // Republish overrides CopyRequirements (so process won't run below)
                                                    if (ResolveCopyRequirements(publishingOptionsInUse, productType) && currentFlags?.RepublishProduct == false)
                                                    {
                                                        // Replacing an app; copy min req settings and custom requirements.
                                                        if (replacedIntuneObj.HasCustomRequirements(newIntuneObj.MatchingSearchPattern.Include, newIntuneObj.MatchingSearchPattern.Exclude, newIntuneObj.MatchingSearchPattern.ProductId.ToString()))
                                                        {
                                                            // This step needs flags to be present with
                                                            // RepublishProduct false; a null currentFlags skips
                                                            // it, because null == false is false in C#. The old
                                                            // app's custom rules, judged against the pattern's
                                                            // include and exclude lists and product id, are
                                                            // appended after any update requirement rules built
                                                            // above.
                                                            _logger?.LogInformation($"Determined that the previous {intuneObjType} has custom requirements that should be copied forward.");

                                                            // updating required properties of existing object
                                                            var requirements = new List<RequirementRule>();
                                                            if (productType == Enum.ProductType.Updates)
                                                            {
                                                                requirements.AddRange(win32LobApp.requirementRules);
                                                            }

                                                            requirements.AddRange(replacedIntuneObj.GetCustomRequirementRules(newIntuneObj.MatchingSearchPattern.Include, newIntuneObj.MatchingSearchPattern.Exclude, newIntuneObj.MatchingSearchPattern.ProductId.ToString()));
                                                            await _intuneService.UpdateRequirementsAsync(publishedObj, requirements.ToArray()).ConfigureAwait(false);
                                                        }
                                                    }

                                                    // In republish mode publishedObj is the replaced app
                                                    // itself, so this removes that app's assignments.
                                                    // The block below then rebuilds them from the
                                                    // pattern, ADR rules and, when enabled, the old
                                                    // assignments.
                                                    if (currentFlags?.RepublishProduct == true && currentFlags?.RepublishFlag?.RecreateAssignments == true)
                                                    {
                                                        _logger?.LogInformation($"{newIntuneObj.MatchingSearchPattern.Product} set to republish and recreate assignments. Will delete all existing assignments.");
                                                        // Delete all existing assignments, will be later brought back
                                                        await _intuneService.DeleteAssignment(publishedObj.id).ConfigureAwait(false);
                                                    }

                                                    // Assignment carry-over runs for a normal
                                                    // replacement, with the flag false, or for a
                                                    // republish that asks to recreate assignments.
                                                    // Missing flags, or a republish without recreate,
                                                    // skip this whole section. That includes
                                                    // dependencies, superseded cleanup, the ESP swap and
                                                    // deletion of the old app.
                                                    if (currentFlags?.RepublishProduct == false || (currentFlags?.RepublishProduct == true && currentFlags?.RepublishFlag?.RecreateAssignments == true))
                                                    {
                                                        //Get old assignments
                                                        var currentAssignmentCollection = await _intuneService.GetAssignmentCollection(replacedIntuneObj.id).ConfigureAwait(false);
                                                        // The old assignments are read from the previous app
                                                        // before anything further down can delete them.
                                                        var existingAssignments = currentAssignmentCollection.Items;
                                                        var dynamicAssignmentCollection = new MobileAppAssignmentCollection();

                                                        // Dynamic assignments are evaluated again from the
                                                        // SDP against the tenant's rules, for updates only.
                                                        // The resulting collection also decides further down
                                                        // whether superseded ADR cleanup runs.
                                                        if (_tenant.AutomaticDeploymentRules.Any() && productType == Enum.ProductType.Updates)
                                                        {
                                                            dynamicAssignmentCollection = IntuneADRHelper.GetAssignmentsFromRuleEvaluation(newIntuneObj.Sdp, _tenant.AutomaticDeploymentRules, _logger);
                                                        }

                                                        var sdpAssignments = IntuneADRHelper.ResolveAssignmentsToPublish(dynamicAssignmentCollection, newIntuneObj.MatchingSearchPattern.IntuneAssignments, _logger);
                                                        if (productType == Enum.ProductType.Updates)
                                                        {
                                                            var responses = await _intuneService.AddAssignment(publishedObj.id, sdpAssignments[Enum.IntuneAssignmentSource.Default]).ConfigureAwait(false);
                                                            foreach (var response in responses)
                                                            {
                                                                notification.IntuneAssignments.Add(new Notification.IntuneAssignment(response.target.groupName, response.intent.ToString(), Enum.IntuneAssignmentSource.Default, response.target.TargetType));
                                                            }
                                                        }

                                                        var resp = await _intuneService.AddAssignment(publishedObj.id, sdpAssignments[Enum.IntuneAssignmentSource.Override]).ConfigureAwait(false);
                                                        foreach (var response in resp)
                                                        {
                                                            notification.IntuneAssignments.Add(new Notification.IntuneAssignment(response.target.groupName, response.intent.ToString(), Enum.IntuneAssignmentSource.Override, response.target.TargetType));
                                                        }

                                                        // Old assignments are copied only when the resolved
                                                        // options ask for it. For updates, ADR-driven
                                                        // targets are filtered out first, so they are not
                                                        // copied forward as plain cached assignments.
                                                        if (ResolveCopyAssignments(publishingOptionsInUse, productType))
                                                        {
                                                            var cachedAssignmentsCollection = new MobileAppAssignmentCollection();
                                                            if (productType == Enum.ProductType.Updates)
                                                            {
                                                                // The old app's ADR ids come from the PmpAdrId
                                                                // markers in its notes. The dynamic collection is
                                                                // then rebuilt from the new app's ADR ids, replacing
                                                                // the rule evaluation above.
                                                                var oldAdrs = IntuneADRHelper.ExtractADRGuid(replacedIntuneObj.notes);
                                                                if (_tenant.AutomaticDeploymentRules.Any())
                                                                {
                                                                    dynamicAssignmentCollection = IntuneADRHelper.GetAssignmentsFromADRIds(appliedADRGuids, _tenant.AutomaticDeploymentRules, _logger);
                                                                }

                                                                if (appliedADRGuids.Any())
                                                                {
                                                                    _logger?.LogDebug("Assignment Ids from list of ADR on new app...");
                                                                    foreach (var adr in appliedADRGuids)
                                                                    {
                                                                        _logger?.LogDebug($"{adr}");
                                                                    }
                                                                }

                                                                if (oldAdrs.Any())
                                                                {
                                                                    _logger?.LogDebug("Assignment Ids from the list of ADR on old app...");
                                                                    foreach (var adr in oldAdrs)
                                                                    {
                                                                        _logger?.LogDebug($"{adr}");
                                                                    }
                                                                }
                                                                //remove matching assignments with or without adr
                                                                var assignmentsToIgnore = IntuneADRHelper.GetUniqueAssignmentsFromIds(oldAdrs, appliedADRGuids, _tenant.AutomaticDeploymentRules);
                                                                if (assignmentsToIgnore.Items.Any())
                                                                {
                                                                    _logger?.LogDebug("Resultant assignment Ids to ignore as they are redundant...");
                                                                    foreach (var assignment in assignmentsToIgnore.Items)
                                                                    {
                                                                        _logger?.LogDebug(!string.IsNullOrWhiteSpace(assignment.target.groupId) ? assignment.target.groupId : assignment.target.TargetType.ToString());
                                                                    }
                                                                }
                                                                // Existing assignments that match the set
                                                                // GetUniqueAssignmentsFromIds derived from the old
                                                                // and new ADR ids are removed. For applications,
                                                                // every old assignment is kept as a candidate.
                                                                cachedAssignmentsCollection = IntuneADRHelper.RemoveRedundantAssignments(existingAssignments, assignmentsToIgnore);
                                                            }
                                                            else
                                                            {
                                                                //process all cached
                                                                cachedAssignmentsCollection.Items.AddRange(existingAssignments);
                                                            }

                                                            if (cachedAssignmentsCollection.Items.Any())
                                                            {
                                                                _logger?.LogDebug("Resultant assignment Ids to process...");
                                                                foreach (var assignment in cachedAssignmentsCollection.Items)
                                                                {
                                                                    _logger?.LogDebug(!string.IsNullOrWhiteSpace(assignment.target.groupId) ? assignment.target.groupId : assignment.target.TargetType.ToString());
                                                                }
                                                            }
                                                            //Get all assignments that don't match new ones
                                                            var assignmentCollection = GetExtraAssignments(cachedAssignmentsCollection.Items, newIntuneObj.MatchingSearchPattern.IntuneAssignments);
                                                            // GetExtraAssignments keeps the cached assignments
                                                            // the pattern does not already define. Before
                                                            // sending, anything already on the new app with the
                                                            // same target type and group id is dropped, as is
                                                            // one fixed group id compared without case. The new
                                                            // app therefore gets no duplicate targets.
                                                            if (assignmentCollection.Items.Any())
                                                            {
                                                                var existingAssignmentsWinningApp = await _intuneService.GetAssignmentCollection(publishedObj.id).ConfigureAwait(false);
                                                                var filteredAssignments = new MobileAppAssignmentCollection(assignmentCollection.Items
                                                            .Where(assignment =>
                                                                !existingAssignmentsWinningApp.Items.Any(existing =>
                                                                    existing.target.TargetType == assignment.target.TargetType &&
                                                                    existing.target.groupId == assignment.target.groupId)
                                                                && !string.Equals(assignment.target.groupId, "NEW7912c-2d34-42a1-9151-92abf2627NEW", StringComparison.OrdinalIgnoreCase))
                                                            .ToList());

                                                                var respons = await _intuneService.AddAssignment(publishedObj.id, filteredAssignments).ConfigureAwait(false);
                                                                foreach (var response in respons)
                                                                {
                                                                    // Copied assignments are reported with source
                                                                    // Cached, apart from Default and Override entries.
                                                                    notification.IntuneAssignments.Add(new Notification.IntuneAssignment(response.target.groupName, response.intent.ToString(), Enum.IntuneAssignmentSource.Cached, response.target.TargetType));
                                                                }
                                                            }
                                                            assignmentCollection = null;
                                                        }
                                                        // Dependencies are copied from the old app id to the
                                                        // new one only on a normal replacement, never in
                                                        // republish mode.
                                                        if (ResolveCopyDependencies(publishingOptionsInUse, productType) && currentFlags?.RepublishProduct == false)
                                                        {
                                                            //The 1.1 version didn't have the full Dependencies object so we always getting dependencies from the Source Application
                                                            await _intuneService.UpdateDependenciesAsync(replacedIntuneObj.id, publishedObj.id).ConfigureAwait(false);
                                                        }

                                                        // Check to see if there any superseding updates that need to be published
                                                        List<Win32LoBApp> priorPublishedVersions = new List<Win32LoBApp>();
                                                        // Catalog products compare against published catalog
                                                        // updates, and all other sources against custom
                                                        // updates. _allPublishedPackages includes apps
                                                        // created earlier in this run, as they are added
                                                        // right after creation.
                                                        if (sourceType == Enum.PackageSource.Catalog)
                                                        {
                                                            priorPublishedVersions = IntuneSynchronizationHelper.FilterUpdates(_allPublishedPackages);
                                                            _logger?.LogInformation($"{priorPublishedVersions.Count} updates are already published in Intune.");
                                                        }
                                                        else
                                                        {
                                                            priorPublishedVersions = IntuneSynchronizationHelper.FilterCustomUpdates(_allPublishedPackages);
                                                            _logger?.LogInformation($"{priorPublishedVersions.Count} custom updates are already published in Intune.");
                                                        }

                                                        // Extract the application guid from the notes field
                                                        var supersededUpdates = GetSupersededUpdatesWithAdrGuid(newIntuneObj, priorPublishedVersions);

                                                        if (currentFlags?.RepublishProduct == false && ResolveDeleteAssignments(publishingOptionsInUse, productType))
                                                        {
                                                            await _intuneService.DeleteAssignment(replacedIntuneObj.id).ConfigureAwait(false);
                                                        }
                                                        else
                                                        {
                                                            // Check to see if there are any ADR assignments, we need the ADR ID
                                                            if (currentFlags?.RepublishProduct == false && productType == Enum.ProductType.Updates && supersededUpdates.Any() && dynamicAssignmentCollection.Items.Any())
                                                            {
                                                                _logger?.LogInformation("Checking for any superseded updates that need to be processed.");

                                                                // This cleanup runs only when old assignments are
                                                                // not deleted wholesale, the replacement is a normal
                                                                // non-republish update, superseded versions exist
                                                                // and the new update has dynamic ADR assignments.
                                                                if (supersededUpdates.Count > 0)
                                                                {
                                                                    // We need a collection of supserseeded Win32LobApps that have had ADR assignments processed.
                                                                    var adrSupersededApps = new List<MobileAppAssignmentCollection>();

                                                                    // Log how many superseded updates we've found
                                                                    _logger?.LogInformation($"Identified {supersededUpdates.Count} superseded updates that need To be processed.");
                                                                    foreach (var app in supersededUpdates)
                                                                    {
                                                                        _logger?.LogInformation($"Identified superseded update {app.displayName} [{app.id}]");
                                                                        // adrSupersededApps grows with each superseded app
                                                                        // and is never cleared. Each app's assignments are
                                                                        // therefore matched against the ADR targets of that
                                                                        // app and of every superseded app handled before it.
                                                                        adrSupersededApps.Add(IntuneADRHelper.GetAssignmentsFromADRIds(IntuneADRHelper.ExtractADRGuid(app.notes), _tenant.AutomaticDeploymentRules, _logger));

                                                                        var assignmentCollection = await _intuneService.GetAssignmentCollection(app.id).ConfigureAwait(false);
                                                                        var priorUpdateAssignments = assignmentCollection.Items;
                                                                        // A superseded app without assignments is logged and
                                                                        // skipped. Its notes keep their ADR markers, because
                                                                        // the trimming below is never reached.
                                                                        if (priorUpdateAssignments?.Any() != true)
                                                                        {
                                                                            _logger?.LogInformation($"No assignments were found on the superseded update {app.displayName} [{app.id}].");
                                                                            continue;
                                                                        }

                                                                        // We need to know how many assignments the superseded updates have
                                                                        _logger?.LogInformation($"Identified {priorUpdateAssignments.Count} assignments On the superseded update that need To be processed.");

                                                                        if (adrSupersededApps.Any())
                                                                        {
                                                                            // A failure for one superseded app is logged, and
                                                                            // the loop continues with the next. Matching
                                                                            // assignments are deleted one by one, then the notes
                                                                            // are cut at the first PmpAdrId: marker, so
                                                                            // PmpUpdateId:PPmpAdrId:G becomes PmpUpdateId:P.
                                                                            // Notes without the marker make IndexOf return -1
                                                                            // and Substring throw; the catch logs that after any
                                                                            // deletions have already happened.
                                                                            try
                                                                            {
                                                                                // We need to check the ADR resources of each superseded application against the assignment resources to see if 
                                                                                // the superseded updates have assignments that are no longer part of any ADR.
                                                                                foreach (var assignment in IntuneADRHelper.GetMatchingAssignments(adrSupersededApps.SelectMany(collection => collection.Items).ToList(), priorUpdateAssignments).Items)
                                                                                {
                                                                                    _logger?.LogInformation($"Identified an assignment targeting {assignment.target} on the replaced Intune update with Win32LobApp ID {app.id} that matches a dynamic assignment rule. This assignment will be deleted.");
                                                                                    await _intuneService.DeleteAssignment(app.id, assignment.id).ConfigureAwait(false);
                                                                                }

                                                                                // Get the append PmpAdrId string so we can remove it from the 'notes' property
                                                                                var appUpdateId = app.notes.Substring(0, app.notes.IndexOf("PmpAdrId:"));
                                                                                await _intuneService.UpdateApplicationPropertiesAsync(app, new Dictionary<string, string> { { "notes", appUpdateId } }).ConfigureAwait(false);
                                                                            }
                                                                            catch (Exception ex)
                                                                            {
                                                                                _logger?.LogError($"An error occurred while deleting an assignment on the superseded update {app.displayName} [{app.id}]: {ex.Message}");
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    _logger?.LogInformation("No superseded updates were found.");
                                                                }
                                                            }
                                                        }

                                                        // When ESP association updating is on for
                                                        // applications, every profile listing the old app id
                                                        // gets the new id in its place and is saved. In
                                                        // republish mode both ids are the same, so the id is
                                                        // removed and added straight back before the save.
                                                        if (productType == Enum.ProductType.Applications && publishingOptionsInUse.UpdateEspAssociation)
                                                        {
                                                            // Ensure the replaced ID is no longer associated any ESPs
                                                            var replacedIntuneObjId = replacedIntuneObj.id;
                                                            var espProfiles = await _intuneService.GetEspProfiles(false).ConfigureAwait(false);
                                                            var espProfilesWithReplacedIntuneObjAssignment = espProfiles?.Where(x => x.selectedMobileAppIds.Contains(replacedIntuneObjId));
                                                            foreach (var espProfile in espProfilesWithReplacedIntuneObjAssignment)
                                                            {
                                                                _logger?.LogInformation($"Removing {replacedIntuneObj.displayName} from Enrollment Status Page: {espProfile.displayName}");
                                                                //1). Remove ID of old app
                                                                espProfile.selectedMobileAppIds.Remove(replacedIntuneObjId);

                                                                //2). Add ID of the new app if it doesn't already exist just in case (shouldn't)
                                                                if (!espProfile.selectedMobileAppIds.Contains(publishedObj.id))
                                                                {
                                                                    _logger?.LogInformation($"Adding {win32LobApp.displayName} to Enrollment Status Page: {espProfile.displayName}");
                                                                    espProfile.selectedMobileAppIds.Add(publishedObj.id);
                                                                }
                                                                else
                                                                {
                                                                    _logger?.LogInformation($"{win32LobApp.displayName} is already associated with Enrollment Status Page: {espProfile.displayName}");
                                                                }

                                                                await UpdateEspSelectedApps(espProfile).ConfigureAwait(false);
                                                            }
                                                        }

                                                        // && binds tighter than ||, so this reads as two
                                                        // cases. The first is applications with republish
                                                        // false, DeleteApplications on and a retention range
                                                        // of 0. The second is updates with DeleteUpdates on,
                                                        // a retention range of 0 and republish false. A
                                                        // nonzero retention range leaves the old app in
                                                        // place here.
                                                        if (productType == Enum.ProductType.Applications && currentFlags?.RepublishProduct == false && publishingOptionsInUse.DeleteApplications && publishingOptionsInUse.ApplicationRetentionRange == 0 || productType == Enum.ProductType.Updates && publishingOptionsInUse.DeleteUpdates && publishingOptionsInUse.UpdateRetentionRange == 0 && currentFlags?.RepublishProduct == false)
                                                        {
                                                            _logger?.LogInformation($"Deleting {replacedIntuneObj.displayName}");
                                                            // A failed delete is recorded and logged but not
                                                            // rethrown, so the publish is still reported as
                                                            // successful.
                                                            try
                                                            {
                                                                await _intuneService.DeleteApplication(replacedIntuneObj.id).ConfigureAwait(false);
                                                            }
                                                            catch (Exception ex)
                                                            {
                                                                if (productType == Enum.ProductType.Applications)
                                                                {
                                                                    Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                                }
                                                                else
                                                                {
                                                                    Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                                }

                                                                _logger?.LogException("while deleting an application", ex);
                                                            }
                                                        }

                                                        _logger?.LogInformation($"Updated {replacedIntuneObj.displayName} [{replacedIntuneObj.id}] with {win32LobApp.displayName} [{publishedObj.id}]");
                                                    }
                                                }

                                                _logger?.LogInformation("Application sent to Intune server.");
                                                // Success is set only after every step above
                                                // finished without an exception escaping into the
                                                // catch below. Errors swallowed inside category,
                                                // ESP, superseded or delete loops still count as
                                                // success.
                                                notification.Cause = Enum.Causes.None;
                                                notification.Status = Enum.PublishingResult.Successful;
                                            }
                                            catch (Exception ex)
                                            {
                                                // publishedObj may already be set when this runs, so
                                                // the caller can get a published app back together
                                                // with a Failed notification and an error message
                                                // about IntuneWinFile creation.
                                                if (productType == Enum.ProductType.Applications)
                                                {
                                                    Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                }
                                                else
                                                {
                                                    Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                                }

                                                notification.Status = Enum.PublishingResult.Failed;
                                                notification.Cause = Enum.Causes.Unknown;
                                                notification.ErrorMessage = $"An error occurred while creating an IntuneWinFile: {ex.Message}";
                                                _logger?.LogException("while creating an IntuneWinFile", ex);
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // Errors while assembling the package source are
                                            // reported with Cause FileDownload. The message uses
                                            // the innermost exception's text plus the outer
                                            // exception's type tag.
                                            if (productType == Enum.ProductType.Applications)
                                            {
                                                Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                            }
                                            else
                                            {
                                                Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                            }

                                            notification.Status = Enum.PublishingResult.Failed;
                                            notification.Cause = Enum.Causes.FileDownload;
                                            notification.ErrorMessage = $"An error occurred while creating a package file - Error: {ex.GetBaseException().Message} ErrorType: {ex.GetTypeFullNameTag()}";
                                            _logger?.LogException("while creating a package file", ex);
                                        }
                                    }
                                    catch (AuthenticodeSignatureException aEx)
                                    {
                                        // A signing failure while copying pre/post scripts stores
                                        // only the bare exception message, always in the
                                        // applications error field, without the method and type
                                        // suffix the other catches add.
                                        Result.LastIntuneAppsErrorMessage = aEx.Message;
                                        notification.Status = Enum.PublishingResult.Failed;
                                        notification.ErrorMessage = $"An error occurred {My.Resources.Resources.Err_CopyingScripts} {aEx.Message}";
                                        notification.Cause = Enum.Causes.PreAndPostScripts;
                                        _logger?.LogException("while copying Pre/Post Script", aEx);
                                    }
                                    catch (Exception ex)
                                    {
                                        if (productType == Enum.ProductType.Applications)
                                        {
                                            Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                        }
                                        else
                                        {
                                            Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                        }

                                        notification.Status = Enum.PublishingResult.Failed;
                                        notification.Cause = Enum.Causes.PreAndPostScripts;
                                        notification.ErrorMessage = $"An error occurred {My.Resources.Resources.Err_CopyingScripts} {ex.Message}";
                                        _logger?.LogException("while copying Pre/Post Script", ex);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Errors while copying the script runner are reported with a
                                    // fixed resource message. The exception text goes only to the
                                    // Result error field and the log.
                                    notification.Status = Enum.PublishingResult.Failed;
                                    notification.Cause = Enum.Causes.ScriptRunner;
                                    notification.ErrorMessage = $"An error occurred {My.Resources.Resources.Err_CopyingScriptRunner}";
                                    if (productType == Enum.ProductType.Applications)
                                    {
                                        Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                    }
                                    else
                                    {
                                        Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                    }

                                    _logger?.LogException("while copying Script-Runner", ex);
                                }
                            }
                        }
                    }

                    // Product flags are cleared after every run that gets here, successful or not,
                    // including an unsuccessful download or failed validation. Exceptions that
                    // reach the catches below skip the reset, so the flags stay set for the next
                    // sync.
                    _coreSettingsService.ResetProductFlags(new ResetFlag(newIntuneObj.MatchingSearchPattern.ProductId, productType, sourceType, _tenant.Id, null));
                }
                catch (CustomAppContentMissingException customAppContentMissingEx)
                {
                    // Publish is skipped; the row is still written as Failed for history, but this
                    // message reads as a warning to the operator - not as a publishing failure.
                    // Cause=CustomAppContentMissing keeps this distinct from generic file failure.
                    if (productType == Enum.ProductType.Applications)
                    {
                        Result.LastIntuneAppsErrorMessage = $"{customAppContentMissingEx.Message}. [UploadIntuneApplication] {customAppContentMissingEx.GetTypeFullNameTag()}";
                    }
                    else
                    {
                        Result.LastIntuneUpdatesErrorMessage = $"{customAppContentMissingEx.Message}. [UploadIntuneApplication] {customAppContentMissingEx.GetTypeFullNameTag()}";
                    }

                    notification.Status = Enum.PublishingResult.Failed;
                    notification.Cause = Enum.Causes.CustomAppContentMissing;
                    notification.ErrorMessage = customAppContentMissingEx.Message;
                    _logger?.LogWarning($"Skipping Intune publishing of {newIntuneObj.Sdp.GetCleanTitle()} because its cloud source file is missing. " +
                                        $"Repair (re-upload) this custom app in the RallaTix cloud portal, then run another sync");
                    // The server's detail on the missing content goes only to the debug log,
                    // together with the product name and id carried by the exception.
                    _logger?.LogDebug($"AB#54210 custom app '{customAppContentMissingEx.ProductName}' (product {customAppContentMissingEx.ProductId}) " +
                                      $"content-missing server detail: {customAppContentMissingEx.ServerDetail}");
                }
                catch (AuthenticodeSignatureException aEx)
                {
                    // A signing failure outside the script copy step keeps Cause Unknown and
                    // stores the bare message in the notification. The logged text points the
                    // operator to a missing code-signing certificate.
                    if (productType == Enum.ProductType.Applications)
                    {
                        Result.LastIntuneAppsErrorMessage = $"{aEx.Message}. [UploadIntuneApplication] {aEx.GetTypeFullNameTag()}";
                    }
                    else
                    {
                        Result.LastIntuneUpdatesErrorMessage = $"{aEx.Message}. [UploadIntuneApplication] {aEx.GetTypeFullNameTag()}";
                    }

                    notification.Status = Enum.PublishingResult.Failed;
                    notification.ErrorMessage = aEx.Message;
                    _logger?.LogException("Error creating detection method PowerShell script because code-signing is enabled, but there is no code-signing certificate available. Please review the following article for a resolution https://docs.example/ui-doc-no-signing-certificate-for-intune", aEx);
                }
                catch (Exception ex)
                {
                    // Any other escaped exception leaves Cause Unknown and puts its message into
                    // the notification and the Result error for the product type.
                    if (productType == Enum.ProductType.Applications)
                    {
                        Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                    }
                    else
                    {
                        Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                    }

                    _logger?.LogException("while publishing an Intune application", ex);
                    notification.Status = Enum.PublishingResult.Failed;
                    notification.ErrorMessage = ex.Message;
                }
            }
            finally
            {
                // The notification is queued in every case. SuccessfullyPublished mirrors its
                // final status on the object newIntuneObj now refers to, which may be the one the
                // payload helper returned through ref.
                notifier.AddNotification(notification);
                newIntuneObj.SuccessfullyPublished = notification.Status == Enum.PublishingResult.Successful;
            }

            // The result is the newly created app, the replaced app in republish mode, or null
            // when publishing never reached Intune.
            return publishedObj;
        }
    }
}
