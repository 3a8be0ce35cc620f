/*
 * Builds a Win32 app package from a catalog package and publishes it to Intune, either as a new
 * app or by refreshing the content of an existing one. The payload is taken from a cached file or
 * downloaded, validated, and staged in a temporary folder with the script runner, scripts,
 * transforms, extra files and logo. The folder is packed into an .intunewin file, app metadata is
 * built, and the app is uploaded. Assignments, scope tags, requirements, dependencies and
 * Enrollment Status Page links are then carried over from the replaced app, which may be deleted.
 * A single Notification starts as Failed and becomes Success only at the end of the innermost try.
 * The finally block always hands it to the notifier.
 */
#nullable disable

using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Exceptions;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using NorviNor.My.Resources;
using AlroRex;
using TorriLor;
using CylaTra;
using Microsoft.Identity.Client;
using Microsoft.UpdateServices.Administration;
using Newtonsoft.Json;
using velveren.Logger.Extensions;
using velveren.Logger;
using AlroRex.Intune;
using AlroRex.Utilities;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Internet;
using Quartz;
using NorviNor.Publishing;
using Enums = PelbeFen.Enums;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
        /// <summary>
        /// Returns the published app, which is one of three values. It is null when publishing
        /// stops before the upload. It is the replaced app when the product is flagged for
        /// republish, because that app's content is overwritten in place. Otherwise it is the newly
        /// created app. Failures never throw out of this method. They are recorded in the
        /// notification, in the Result error messages and in the log, so callers must inspect the
        /// notification or SuccessfullyPublished rather than catch exceptions.
        /// </summary>
        private async Task<Win32LoBApp> UploadIntuneApplication(AlroRex.Repositories.Interfaces.IIntuneRepository intuneService, Enums.IntuneObjectType intuneObjType,
            Package newIntuneObj, ProductFlags currentFlags, Win32LoBApp replacedIntuneObj,
            Notificator notifier, FileInfo cachedPayloadFile = null)
        {
            // Stays null on every path that fails before the upload step, so a null return
            // reliably means nothing was published.
            Win32LoBApp result = null;
             
            // Assigned in both branches below before any code that can throw, so every catch and
            // the finally block can safely write to it.
            Notification notify;
            
            // The product type drives almost every later branch: applications versus updates
            // decide the task kind, the install command, the display-name prefix, requirement
            // rules, ADR handling and the deletion settings.
            var productType = SynchronizationHelper.GetProductType(intuneObjType);
            var source = newIntuneObj.Source;
            
            // The task kind combines the product type with whether an existing object is being
            // replaced. For example, an application with no replaced object maps to
            // IntuneAppCreationWithOnlineContent, and an update with a replaced object maps to
            // IntuneUpdateUpdateWithOnlineContent. The status is preset to Failed so that any
            // early exit reports failure without extra code.
            if(productType == Enums.ProductType.IntuneApp)
            {   
                var evaluateObject = replacedIntuneObj == null ? Enums.TaskKind.IntuneAppCreationWithOnlineContent : Enums.TaskKind.IntuneAppUpdateWithOnlineContent;
                notify = new Notification(evaluateObject, newIntuneObj, Enums.PublishingResult.Failed);
            }
            else
            {   
                var evaluateObject = replacedIntuneObj == null ? Enums.TaskKind.IntuneUpdateCreationWithOnlineContent : Enums.TaskKind.IntuneUpdateUpdateWithOnlineContent;
                notify = new Notification(evaluateObject, newIntuneObj, Enums.PublishingResult.Failed);
            }

            // Tenant identity is stamped before the try so the notification identifies the tenant
            // even when the very first step fails.
            notify.TenantFriendlyName = _tenant.AuthenticationSettings.FriendlyName;
            notify.TenantId = _tenant.Id;

            // Outer handler for failures that escape the nested tries, mainly from payload
            // retrieval and download. It separates missing custom-app content and code-signing
            // failures from everything else.
            try
            {
                // One folder stages the package contents and the other receives the generated
                // .intunewin output. Both live under the configured temporary location and are
                // disposed when this block ends, whether or not an exception occurs.
                using (var temporaryPackageDirectory = new DisposableFolder(_settings.TemporaryFolderLocation))
                using (var intuneWinFileDirectory = new DisposableFolder(_settings.TemporaryFolderLocation))
                {
                    // Indexing the first installable item requires InstallableItems to be
                    // non-empty. An empty list throws here and is handled by the outer generic
                    // catch.
                    var installableItem = newIntuneObj.Sdp.InstallableItems[0].OriginalSourceFile;

                    // The package is passed by reference, so the helper may replace newIntuneObj.
                    // Everything after this line, including the finally block, works with whatever
                    // instance it leaves behind. The returned uri names the destination file
                    // inside the staging folder.
                    var uri = SynchronizationHelper.GetPayloadFile(ref newIntuneObj, temporaryPackageDirectory.FullName, _velverenCatalogService, _velverenStorageService, _cancellationToken);

                    DownloadResult downloadResult;

                    // A cached payload skips the network entirely. The file is copied over the
                    // expected destination, and a DownloadResult is synthesized that marks the
                    // content as local and takes its size from the cached file.
                    if (cachedPayloadFile != null)
                    {
                        cachedPayloadFile.CopyTo(uri.DestinationFile.FullName, overwrite: true);

                        downloadResult = new DownloadResult
                        {
                            ContentSource = DownloadResult.FileOrigin.Local,
                            Size = cachedPayloadFile.Length
                        };
                    }
                    else
                    {
                        // Blocks this thread until the download manager finishes, so the payload
                        // is on disk before validation starts.
                        var downloadJob = _downloadMgr.RetrieveFile(uri);
                        downloadJob.WaitForCompletion();
                        downloadResult = downloadJob.Result;
                    }

                    // When the download followed a redirect, the final URL is recorded in the run
                    // result as a binary web download for this vendor and product. AddUniqueItem
                    // is used so repeated packages do not add the same entry twice.
                    if(downloadResult.IsRedirected)
                    {
                        Result.WebDownloads.AddUniqueItem(new WebDownload(newIntuneObj.MatchingSearchPattern.Vendor,
                            newIntuneObj.MatchingSearchPattern.Product, new Uri(downloadResult.RedirectedURL), WebDownload.DownloadTarget.Binary));
                    }

                    // Only two sources are reported: a Local origin maps to Local, and any other
                    // origin is reported as Online.
                    notify.ChangeContentSource(downloadResult.ContentSource == DownloadResult.FileOrigin.Local
                        ? Enums.ContentSource.Local
                        : Enums.ContentSource.Online);

                    // Size and error message are copied from the download result at once, so a
                    // failed download is already described in the notification before the validity
                    // check below.
                    notify.Size = downloadResult.Size;
                    notify.ErrorMessage = downloadResult.ErrorMessage;

                    // Validity is a short-circuit chain with three steps. The download must have
                    // succeeded, then ValidatePayload must pass, and only for zipped content must
                    // ValidateZip also pass. If ValidatePayload fails, the zip check never runs.
                    // Both validators receive the notification by reference so they can record
                    // their own failure details.
                    var payloadIsValid = downloadResult.IsSuccessful;

                    if (payloadIsValid)
                    {
                        var isZippedPayload = newIntuneObj.Sdp.IsZippedContent();

                        payloadIsValid = SynchronizationHelper.ValidatePayload(uri, ref notify, _logger)
                            && (!isZippedPayload || SynchronizationHelper.ValidateZip(new DirectoryInfo(temporaryPackageDirectory.FullName), uri.DestinationFile.FullName, uri, ref notify, _logger, true));
                    }

                    // An invalid payload skips the whole packaging and publishing block. The
                    // result stays null and the notification stays Failed with the download or
                    // validation message. Execution still continues to the product-flag reset
                    // after the using block.
                    if (payloadIsValid)
                    {
                        // The verified SHA-1 digest is stamped only after validation succeeds, so
                        // an unverified payload never gets a digest recorded.
                        SynchronizationHelper.StampVerifiedSha1Digest(newIntuneObj, uri, _logger);

                        // Failures inside this try that escape the inner handlers are reported as
                        // CopyScriptRunnerFailed.
                        try
                        {   
                            // When the tenant does not override end-user notification
                            // localization, an empty string is passed as the log folder name.
                            var logDir = _tenant.OverrideEnduserNotificationLocalization ? _tenant.Id.ToString() : string.Empty; //Log location will go with Tenant Id
                            SynchronizationHelper.CopyScriptRunner(temporaryPackageDirectory.FullName, logDir, _logger);

                            // Script copying can fail on code signing.
                            // AuthenticodeSignatureException is caught separately, but both
                            // catches report CodeSigningFailed.
                            try
                            {
                                // The tenant's code-signing certificate thumbprint and store, the
                                // timestamp server and enforcement setting, and the switch for
                                // signing detection scripts are all passed along with the
                                // temporary folder, the download manager and the certificate
                                // validator. Signing-related settings for this step therefore come
                                // from two places: the tenant publishing settings and the global
                                // settings.
                                SynchronizationHelper.CopyScriptFiles(newIntuneObj.MatchingSearchPattern, temporaryPackageDirectory.FullName, 
                                     _tenant.PublishingSettings.CodeSigningCertificateThumbprint, _tenant.PublishingSettings.CodeSigningCertificateStoreName,
                                     _settings.TimestampServerUrl, _settings.EnforceTimestamping, _settings.TemporaryFolderLocation, _tenant.PublishingSettings.SignDetectionScripts, _downloadMgr, _certificateValidator, _settings.AdditionalContentRepository, _logger);

                                // Failures while building the package file or copying extra
                                // content land in the catch below and are reported as
                                // PackageFileCreationFailed, using the innermost exception's
                                // message.
                                try
                                {   
                                    // Transforms are copied before the custom-action arguments are
                                    // built. The arguments take the package by reference, so later
                                    // helpers see any change the constructor makes.
                                    SynchronizationHelper.CopyTransformFiles(newIntuneObj, temporaryPackageDirectory.FullName, _settings.AdditionalContentRepository, _logger);
                                    // The tenant's organization name wins unless it is blank or
                                    // whitespace, in which case the global one is used. The MSI
                                    // timeout is the configured maximum runtime only when that
                                    // limit is enabled. Otherwise it is 0, so a disabled limit
                                    // with a 120 value still passes 0.
                                    var customActionArguments = new CustomActionArguments(ref newIntuneObj)
                                    {
                                        LogRetentionDays = _settings.ScriptrunnerLogRetentionDays,
                                        OrganizationName = !string.IsNullOrWhiteSpace(_tenant.OrganizationName) ? _tenant.OrganizationName : _settings.OrganizationName,
                                        MsiInstallationTimeout = _settings.IsScriptrunnerMsiMaxRuntimeEnabled ? _settings.ScriptrunnerMsiMaxRuntime : 0
                                    };

                                    // Tokens in the script arguments are substituted before the
                                    // package file is written, so CreatePackageFile works from the
                                    // substituted values.
                                    SynchronizationHelper.ReplaceScriptArgumentTokens(newIntuneObj, customActionArguments, _logger);
                                    SynchronizationHelper.CreatePackageFile(newIntuneObj, temporaryPackageDirectory.FullName, customActionArguments, _logger);

                                    
                                    // Extra files and folders from the matching pattern are copied
                                    // only when their lists contain entries. The lists themselves
                                    // must not be null, because Count is read directly.
                                    if(newIntuneObj.MatchingSearchPattern.AdditionalFiles.Count > 0)
                                    {
                                        SynchronizationHelper.CopyAdditionalFiles(newIntuneObj.MatchingSearchPattern.AdditionalFiles, 
                                            temporaryPackageDirectory.FullName, 
                                            _settings.AdditionalContentRepository, 
                                            _logger);
                                    }   

                                    if(newIntuneObj.MatchingSearchPattern.AdditionalFolders.Count > 0)
                                    {
                                        SynchronizationHelper.CopyAdditionalFolders(newIntuneObj.MatchingSearchPattern.AdditionalFolders, 
                                            temporaryPackageDirectory.FullName, 
                                            _settings.AdditionalContentRepository, 
                                            _logger);
                                    }

                                    // The tenant's logo path is used only when the tenant
                                    // overrides the logo. Otherwise the global image path applies,
                                    // and a blank or whitespace path skips the logo entirely.
                                    var companyLogoPath = _tenant.OverrideCompanyLogoPath ? _tenant.CompanyLogoPath : _settings.CompanyLogoImagePath;
                                    if(!string.IsNullOrWhiteSpace(companyLogoPath))
                                    {
                                        SynchronizationHelper.CopyCompanyLogo(temporaryPackageDirectory.FullName, companyLogoPath, _settings.AdditionalContentRepository, _logger);
                                    }

                                    // This try covers packing, upload and every post-publish step.
                                    // Any exception from any of them, including an upload or
                                    // assignment failure, is reported as PackageFileCreationFailed
                                    // with the "creating an IntuneWinFile" message.
                                    try
                                    {
                                        //--------------------------------------------------------------------------------
                                        // Create IntuneWin Package
                                        //--------------------------------------------------------------------------------
                                       
                                        var intuneWinInfo = CreateIntuneWinPackage(temporaryPackageDirectory.FullName, "RallaTix-ScriptRunner.exe", intuneWinFileDirectory.FullName)
                                            .GetAwaiter().GetResult();

                                        // ADR ids are evaluated only for updates on tenants that
                                        // have automatic deployment rules. The list stays empty
                                        // otherwise, which later suppresses the ADR suffixes in
                                        // the notes and the dynamic assignments.
                                        _logger?.LogDebug("Evaluating applicable Inture ADRs");
                                        List<Guid> appliedADRIds = new List<Guid>();
                                        // 5. ADR Rules check for INT-v1-91
                                        if (_tenant.AutomaticDeploymentRules.Any() && productType == Enums.ProductType.IntuneUpdate)
                                        {
                                            appliedADRIds = IntuneADRHelper.GetADRIdsFromRuleEvaluation(newIntuneObj.Sdp, _tenant.AutomaticDeploymentRules, _logger);
                                        }
                                        // The notes field is how published objects are tied back
                                        // to catalog packages. It carries a type-specific prefix
                                        // plus the package id, and previous values are parsed back
                                        // out of it below.
                                        var notifyNotes = string.Empty;
                                        string newVelverenIdTag = newIntuneObj.Sdp.PackageId.ToString();
                                        // This is null when no object is being replaced. The GUID
                                        // lookup below is then skipped, and oldAppGuidTag stays an
                                        // empty string.
                                        string oldPmpIdTag = replacedIntuneObj?.notes;
                                        string oldAppGuidTag = string.Empty;
                                        // The extractor matches the object type that wrote the
                                        // notes. Application, CustomApplication and Update each
                                        // use their own extractor, and every other type falls
                                        // through to the custom-update extractor.
                                        if (oldPmpIdTag != null)
                                        {
                                            if (intuneObjType == Enums.IntuneObjectType.Application)
                                            {
                                                oldAppGuidTag = IntuneSynchronizationHelper.ExtractFirstAppGuid(oldPmpIdTag, _logger);
                                            }
                                            else if (intuneObjType == Enums.IntuneObjectType.CustomApplication)
                                            {
                                                oldAppGuidTag = IntuneSynchronizationHelper.ExtractFirstCustomAppGuid(oldPmpIdTag, _logger);
                                            }
                                            else if (intuneObjType == Enums.IntuneObjectType.Update)
                                            {
                                                oldAppGuidTag = IntuneSynchronizationHelper.ExtractFirstUpdateGuid(oldPmpIdTag, _logger);
                                            }
                                            else
                                            {
                                                oldAppGuidTag = IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(oldPmpIdTag, _logger);
                                            }
                                        }
                                        
                                        // Missing flags count as true for the outer check, but the
                                        // inner check needs an explicit republish request. Suppose
                                        // the old notes hold package A while the catalog now has
                                        // package B and republish is set. The flag is reset and
                                        // the flags are reloaded from the settings service, and
                                        // every later branch reads the reloaded value. This
                                        // requires the pattern's ProductId to have a value,
                                        // because .Value is read.
                                        if (currentFlags?.RepublishProduct ?? true)
                                        {
                                            // IF republish flag is true with upgraded version we can update the tag from here 
                                            if (newVelverenIdTag != oldAppGuidTag && (currentFlags?.RepublishProduct ?? false))
                                            {
                                                _logger?.LogWarning($"{newIntuneObj.MatchingSearchPattern.Product} is marked for republish, but a newer version is in the catalog. The latest version will be published - {newIntuneObj.Sdp.Title}");
                                                SynchronizationHelper.ResetIntuneRepublishProductFlag(_coreSettingsService, newIntuneObj, intuneObjType, _tenant.Id);
                                                currentFlags = _coreSettingsService.GetProductFlags(productType, source, newIntuneObj.MatchingSearchPattern.ProductId.Value, _tenant.Id, newIntuneObj.MatchingSearchPattern.ConfigId);
                                            }
                                        }

                                        // The notes value is built as a prefix plus the package
                                        // id. For the two update types, each applied ADR id is
                                        // appended with no separator. For example, two rules give
                                        // "PmpUpdateId:<pkg>PmpAdrId:<g1>PmpAdrId:<g2>". The
                                        // superseded-update cleanup further down relies on this
                                        // layout, because it cuts notes at the first "PmpAdrId:".
                                        switch (intuneObjType)
                                        {
                                            case Enums.IntuneObjectType.Application: notifyNotes = "PmpAppId:" + newVelverenIdTag; break;
                                            case Enums.IntuneObjectType.CustomApplication: notifyNotes = "PmpCustomAppId:" + newVelverenIdTag; break;
                                            case Enums.IntuneObjectType.Update:
                                                notifyNotes = "PmpUpdateId:" + newVelverenIdTag;
                                                if (appliedADRIds.Any())
                                                {
                                                    foreach (var adrId in appliedADRIds)
                                                    {
                                                        notifyNotes += $"PmpAdrId:{adrId}";
                                                    }
                                                }
                                                break;
                                            default:
                                                notifyNotes = "PmpCustomUpdateId:" + newVelverenIdTag;
                                                if (appliedADRIds.Any())
                                                {
                                                    foreach (var adrId in appliedADRIds)
                                                    {
                                                        notifyNotes += $"PmpAdrId:{adrId}";
                                                    }
                                                }
                                                break;
                                        }

                                        // When an existing object is replaced and the tenant's
                                        // DeleteApplications setting is on, the notes freshly
                                        // built above are discarded. The old notes are reused
                                        // instead, with only the old id swapped for the new one,
                                        // so any other text in the old notes is kept. This check
                                        // reads the tenant settings directly, not the per-pattern
                                        // override resolved below.
                                        if (replacedIntuneObj != null)
                                        {
                                            if(_tenant.PublishingSettings.DeleteApplications)
                                            {
                                                notifyNotes = oldPmpIdTag.Replace(oldAppGuidTag, newVelverenIdTag);
                                            }

                                        }

                                        // Only the install verb differs by product type.
                                        // Applications use /InstallPackage and updates use
                                        // /UpdatePackage, while the uninstall command further down
                                        // is the same for both.
                                        string installCmdLine;
                                        if (productType == Enums.ProductType.IntuneApp)
                                        {
                                            installCmdLine = "RallaTix-ScriptRunner.exe /InstallPackage";
                                        }
                                        else
                                        {
                                            installCmdLine = "RallaTix-ScriptRunner.exe /UpdatePackage";
                                        }
                                        _logger?.LogDebug("Creating Win32LobApp");

                                        // A per-pattern publishing override replaces the tenant's
                                        // publishing settings as a whole. Settings are not merged
                                        // field by field.
                                        var publishingOptions = newIntuneObj.MatchingSearchPattern.PublishingOptionsOverride ?? _tenant.PublishingSettings;

                                        // Calculate the return codes
                                        Win32LobAppReturnCode[] returnCodes;

                                        // Return codes are chosen in order of precedence. Explicit
                                        // codes on the matching pattern win. Otherwise the
                                        // replaced object's codes are reused when it has a
                                        // non-empty list. Otherwise the defaults from Win32LoBApp
                                        // apply.
                                        if (!newIntuneObj.MatchingSearchPattern.ReturnCodes.Any())
                                        {
                                            returnCodes = replacedIntuneObj != null && replacedIntuneObj.returnCodes != null && replacedIntuneObj.returnCodes.Any()
                                                ? replacedIntuneObj.returnCodes
                                                : Win32LoBApp.GetDefaultReturnCodes();
                                        }
                                        else
                                        {
                                            returnCodes = GetCustomerReturnCodes(newIntuneObj.MatchingSearchPattern.ReturnCodes);
                                        }

                                        // Check whether we are supposed to make the application featured.
                                        var isFeatured = productType == Enums.ProductType.IntuneApp &&
                                                         (replacedIntuneObj != null
                                                             ? replacedIntuneObj.isFeatured
                                                             : newIntuneObj.MatchingSearchPattern.IsFeatured);

                                        // Several fields are derived here. Both architecture
                                        // fields come from the same service call, made once for
                                        // each field. Updates get an "Update for " prefix on the
                                        // display name. The display version is extracted from the
                                        // package title. The minimum free disk space is the
                                        // .intunewin file size converted to megabytes. The
                                        // information and privacy URLs come from the first
                                        // display-info entry, so that collection must not be
                                        // empty. Available uninstall is allowed if the publishing
                                        // options allow it or the replaced app already allowed it.
                                        var win32LobApp = new Win32LoBApp
                                        {
                                            applicableArchitectures = _applicableArchitectureService.CreateFromPackage(newIntuneObj).SupportedArchitectures,
                                            allowedArchitectures = _applicableArchitectureService.CreateFromPackage(newIntuneObj).SupportedArchitectures,
                                            description = IntuneSynchronizationHelper.ApplyNamingConvention(productType == Enums.ProductType.IntuneApp ? SynchronizationHelper.GetDescriptionFromApp(newIntuneObj) : newIntuneObj.Sdp.Description, newIntuneObj, _logger),
                                            detectionRules = GetIntuneDetectionRules(newIntuneObj, intuneObjType),
                                            displayName = (productType == Enums.ProductType.IntuneUpdate ? "Update for " : "") + newIntuneObj.Sdp.Title,
                                            displayVersion = newIntuneObj.Sdp.Title.ExtractReleaseNumber(),
                                            fileName = intuneWinInfo.FileName,
                                            notes = notifyNotes,
                                            minimumFreeDiskSpaceInMB = FileSystem.ConvertBytesToMegabytes(new FileInfo(intuneWinInfo.IntuneWinFilePath).Length),
                                            installCommandLine = installCmdLine,
                                            installExperience = new InstallExperience
                                            {   
                                                runAsAccount = ResolveInstallRunAsAccountType(newIntuneObj.MatchingSearchPattern.AppInstallBehavior),
                                                deviceRestartBehavior = InstallExperience.Win32LobAppRestartBehavior.basedOnReturnCode,
                                                maxRunTimeInMinutes = ResolveWin32MaxRunTime(replacedIntuneObj, publishingOptions)
                                            },
                                            informationUrl = newIntuneObj.MatchingSearchPattern.DisplayInfoCollection[0].Documentation,
                                            isFeatured = isFeatured,
                                            privacyInformationUrl = newIntuneObj.MatchingSearchPattern.DisplayInfoCollection[0].Privacy,
                                            minimumSupportedOperatingSystem = new MinimumSupportedOperatingSystem { v10_1607 = true },
                                            publisher = newIntuneObj.MatchingSearchPattern.Vendor,
                                            returnCodes = returnCodes,
                                            setupFilePath = intuneWinInfo.SetupFile,
                                            uninstallCommandLine = "RallaTix-ScriptRunner.exe /UninstallPackage",
                                            allowAvailableUninstall = publishingOptions.AllowAvailableUninstall || (replacedIntuneObj != null && replacedIntuneObj.allowAvailableUninstall)
                                        };

                                        // The display name is settled here and copied into the
                                        // notification afterwards, so notification titles match
                                        // what Intune shows.
                                        _logger?.LogDebug("Applying Intune naming convention");

                                        // An explicit naming convention on the pattern takes
                                        // precedence over both the default title and the
                                        // configuration-based name.
                                        if (!string.IsNullOrEmpty(newIntuneObj.MatchingSearchPattern.IntuneNamingConvention))
                                        {
                                            win32LobApp.displayName = IntuneSynchronizationHelper.ApplyNamingConvention(newIntuneObj, _logger);
                                            _logger?.LogInformation($"New name after applying naming convention: {win32LobApp.displayName}");
                                        }
                                        else
                                        {
                                            // INT-v1-146: For custom configurations (ConfigId present) without an explicit
                                            // IntuneNamingConvention, default displayName to "{Title} - {Configuration Name}".
                                            // This ensures unique names when multiple configurations target the same product.
                                            if (newIntuneObj.MatchingSearchPattern.ConfigId.HasValue)
                                            {
                                                // CustomName wins over ConfigurationName when it is
                                                // not blank. For example, title "Tool 5.1" with
                                                // configuration "Kiosk" becomes "Tool 5.1 - Kiosk",
                                                // or "Update for Tool 5.1 - Kiosk" for an update. If
                                                // both names are blank, the default display name
                                                // built earlier stays.
                                                var customName = !string.IsNullOrWhiteSpace(newIntuneObj.MatchingSearchPattern.CustomName)
                                                    ? newIntuneObj.MatchingSearchPattern.CustomName
                                                    : newIntuneObj.MatchingSearchPattern.ConfigurationName;

                                                if (!string.IsNullOrWhiteSpace(customName))
                                                {
                                                    var prefix = productType == Enums.ProductType.IntuneUpdate ? "Update for " : "";
                                                    win32LobApp.displayName = $"{prefix}{newIntuneObj.Sdp.Title} - {customName}";
                                                    _logger?.LogInformation($"Configuration has no explicit Intune naming convention; defaulted displayName to: {win32LobApp.displayName}");
                                                }
                                            }
                                        }
                                        notify.Title = win32LobApp.displayName;

                                        // Icon bytes may remain null, in which case no large icon
                                        // is set and the republish branch does not update the
                                        // icon. The separate temporary icon folder is disposed as
                                        // soon as the bytes are read.
                                        byte[] iconByteArray = null;
                                        using (DisposableFolder tempIconDirectory = new DisposableFolder(_settings.TemporaryFolderLocation))
                                        {
                                            iconByteArray = SynchronizationHelper.GetIconBytes(newIntuneObj, temporaryPackageDirectory.FullName, tempIconDirectory, _downloadMgr,
                                                Result.WebDownloads, _velverenStorageService, _cancellationToken, _settings.AdditionalContentRepository, _logger);
                                        }

                                        // Copying requirements is decided from the publishing
                                        // options and product type. The hardware and OS values are
                                        // copied below only when an existing object is being
                                        // replaced.
                                        var performCopyRequirements = ResolveCopyRequirements(publishingOptions, productType);

                                        if (performCopyRequirements && replacedIntuneObj != null)
                                        {
                                            // Zero or negative values on the replaced object are
                                            // treated as unset. Only positive CPU speed, memory
                                            // and processor-count values are copied forward.
                                            if (replacedIntuneObj.minimumCpuSpeedInMHz > 0)
                                            {
                                                win32LobApp.minimumCpuSpeedInMHz = replacedIntuneObj.minimumCpuSpeedInMHz;
                                            }

                                            if (replacedIntuneObj.minimumMemoryInMB > 0)
                                            {
                                                win32LobApp.minimumMemoryInMB = replacedIntuneObj.minimumMemoryInMB;
                                            }
                                            if (replacedIntuneObj.minimumNumberOfProcessors > 0)
                                            {
                                                win32LobApp.minimumNumberOfProcessors = replacedIntuneObj.minimumNumberOfProcessors;
                                            }

                                            // The replaced object's minimum OS flags replace the
                                            // Windows 10 1607 default only when they differ from
                                            // it.
                                            if (!win32LobApp.minimumSupportedOperatingSystem.Equals(replacedIntuneObj.minimumSupportedOperatingSystem))
                                            {
                                                win32LobApp.minimumSupportedOperatingSystem = replacedIntuneObj.minimumSupportedOperatingSystem;
                                            }

                                            // A release string on the replaced object wins over
                                            // the OS flags. It is copied, and the flag object is
                                            // replaced with an empty one, so the requirement rests
                                            // on the release string alone.
                                            if (!string.IsNullOrWhiteSpace(replacedIntuneObj.minimumSupportedWindowsRelease))
                                            {
                                                win32LobApp.minimumSupportedWindowsRelease = replacedIntuneObj.minimumSupportedWindowsRelease;
                                                win32LobApp.minimumSupportedOperatingSystem = new MinimumSupportedOperatingSystem();
                                            }
                                        }

                                        // Generated requirement rules are attached only to
                                        // updates. Applications carry only the detection rules set
                                        // above.
                                        if (productType == Enums.ProductType.IntuneUpdate)
                                        {
                                            win32LobApp.requirementRules = GetIntuneRequirementRules(newIntuneObj);
                                        }

                                        if (iconByteArray != null)
                                        {
                                            win32LobApp.largeIcon = new MimeContent
                                            {
                                                type = "image/png", value = iconByteArray
                                            };
                                        }

                                        // In a republish, only the content of the existing app is
                                        // replaced, and the result becomes that same object. The
                                        // freshly built win32LobApp metadata is not sent. Only
                                        // isFeatured, when it changed for an application, and the
                                        // icon, when one was found, are pushed separately. The
                                        // encryption info for the existing id is updated to the
                                        // new package's key and IV.
                                        if (currentFlags?.RepublishProduct ?? false)
                                        {
                                            // Update existing app
                                            result = replacedIntuneObj;
                                            await _intuneService.SetApplicationContentAsync(intuneWinInfo.IntuneWinFilePath, intuneWinInfo, replacedIntuneObj).ConfigureAwait(false);

                                            _encryptionInfo.PackageEncryptionInfos.UpdateItem(new Guid(result.id), intuneWinInfo.EncryptionKey, intuneWinInfo.InitializationVector);
                                            if (productType == Enums.ProductType.IntuneApp && replacedIntuneObj.isFeatured != newIntuneObj.MatchingSearchPattern.IsFeatured)
                                            {
                                                await _intuneService.UpdateApplicationPropertiesAsync(result, new Dictionary<string, string>
                                                {
                                                    { "isFeatured", $"{newIntuneObj.MatchingSearchPattern.IsFeatured}" }
                                                }).ConfigureAwait(false);
                                            }

                                            if (iconByteArray != null)
                                            {
                                                await _intuneService.UpdateApplicationIconAsync(replacedIntuneObj, new MimeContent
                                                {
                                                    type = "image/png",
                                                    value = iconByteArray
                                                }).ConfigureAwait(false);
                                            }
                                        }
                                        else
                                        {
                                            // A new app is created from the built metadata
                                            // together with the .intunewin file. Its id is then
                                            // used for the notification, for the new
                                            // encryption-info entry, and for every category, ESP
                                            // and assignment call below.
                                            _logger?.LogInformation("Sending application to Intune server.");
                                            result = await _intuneService.CreateApplicationAsync(intuneWinInfo.IntuneWinFilePath, intuneWinInfo, win32LobApp).ConfigureAwait(false);

                                            // Record the newly created application in the list of all published packages
                                            if(result != null && _allPublishedPackages != null) _allPublishedPackages.Add(result);

                                            notify.Win32AppId = result.id;
                                            _encryptionInfo.PackageEncryptionInfos.AddItem(new PackageEncryptionInfo(new Guid(result.id),
                                                intuneWinInfo.EncryptionKey, intuneWinInfo.InitializationVector));
                                        }

                                        // The configuration identity is tracked against the
                                        // resulting app id for every product type. The id is
                                        // passed null-safely, so a null result does not throw
                                        // here.
                                        IntuneConfigurationTrackingWriter.TryTrackIntuneConfigurationIdentity(
                                            _productConfigurationTrackingRepository,
                                            newIntuneObj,
                                            productType,
                                            result?.id,
                                            _tenant.Id,
                                            _logger);

                                        // Delay by 2 seconds and allow faster propagation of the application within Intune.
                                        // WARNING: We only just created the app so we need to do this. Potential timing issue here.
                                        Thread.Sleep(2000);

                                        // Each category assignment has its own try, so one failed
                                        // category does not stop the rest or fail the publish.
                                        // Only the last error message survives in the run result.
                                        var categoryIdCount = newIntuneObj.MatchingSearchPattern.IntuneCategoryIDs.Count;
                                        if (categoryIdCount > 0)
                                        {
                                            // The log message is pluralized from the count. One
                                            // category logs "category", and three log
                                            // "categories".
                                            _logger?.LogInformation($"Assigning {categoryIdCount} categor{(categoryIdCount == 1 ? "y" : "ies")} to {newIntuneObj.Sdp.Title}");
                                            foreach (var categoryId in newIntuneObj.MatchingSearchPattern.IntuneCategoryIDs)
                                            {
                                                try
                                                {
                                                    await _intuneService.AssignAppCategoryAsync(result.id, categoryId).ConfigureAwait(false);
                                                }
                                                catch (Exception ex)
                                                {
                                                    if (productType == Enums.ProductType.IntuneApp)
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

                                        // ESP additions follow the same pattern as categories.
                                        // Each profile is attempted independently, and a failure
                                        // is recorded without aborting the publish.
                                        var intuneAppEspIdCount = newIntuneObj.MatchingSearchPattern.IntuneAppEspIDs.Count;
                                        if (intuneAppEspIdCount > 0)
                                        {
                                            _logger?.LogInformation($"Assigning {newIntuneObj.Sdp.Title} to {intuneAppEspIdCount} Enrollment Status Pag{(intuneAppEspIdCount == 1 ? "e" : "es")}");
                                            foreach (var espAppId in newIntuneObj.MatchingSearchPattern.IntuneAppEspIDs)
                                            {
                                                try
                                                {
                                                    await _intuneService.AddAppToEsp(result.id, espAppId).ConfigureAwait(false);
                                                }
                                                catch (Exception ex)
                                                {
                                                    if (productType == Enums.ProductType.IntuneApp)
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

                                        // set fixed timezone for any time based assignments
                                        foreach(var assignment in newIntuneObj.MatchingSearchPattern.IntuneAssignments.Items)
                                        {
                                            // Install-time settings on the configured assignments
                                            // are fixed in place before they are used by either
                                            // the new-app or the replaced-app path below.
                                            // Assignments without settings are left untouched.
                                            assignment.settings?.installTimeSettings?.SetToFixeDate();
                                        }
                                        // This path is for a brand-new object. A republish always
                                        // has a replaced object, so it takes the else branch.
                                        if (replacedIntuneObj == null)
                                        {
                                            // ADR assignments
                                            var updateADRAssignments = new MobileAppAssignmentCollection();
                                            // Dynamic assignments come only from the ADR ids
                                            // applied to this update. Applications and tenants
                                            // without rules keep the empty collection.
                                            if (productType == Enums.ProductType.IntuneUpdate && _tenant.AutomaticDeploymentRules.Any())
                                            {
                                                updateADRAssignments = IntuneADRHelper.GetAssignmentsFromADRIds(appliedADRIds, _tenant.AutomaticDeploymentRules, _logger);
                                            }

                                            // ResolveAssignmentsToPublish splits the merged
                                            // assignments by source. Dynamic (ADR) assignments are
                                            // added only for updates, while Static (configured)
                                            // assignments are always added. Each assignment the
                                            // service reports as added is recorded on the
                                            // notification with its source.
                                            if (newIntuneObj.MatchingSearchPattern.IntuneAssignments.Items.Any())
                                            {
                                                // Create Assignments
                                                var assignmentCollection =
                                                    IntuneADRHelper.ResolveAssignmentsToPublish(updateADRAssignments, newIntuneObj.MatchingSearchPattern.IntuneAssignments, _logger);
                                                if (productType == Enums.ProductType.IntuneUpdate)
                                                {
                                                    var addedADRAssignments = await _intuneService.AddAssignment(result.id, assignmentCollection[Enums.IntuneAssignmentSource.Dynamic]).ConfigureAwait(false);
                                                    foreach (var assignment in addedADRAssignments)
                                                    {
                                                        notify.IntuneAssignments.Add(new Notification.IntuneAssignment(assignment.target.groupName, assignment.intent.ToString(), Enums.IntuneAssignmentSource.Dynamic, assignment.target.TargetType));
                                                    }
                                                }

                                                var addedMatchingAssignments = await _intuneService.AddAssignment(result.id, assignmentCollection[Enums.IntuneAssignmentSource.Static]).ConfigureAwait(false);
                                                foreach (var assignment in addedMatchingAssignments)
                                                {
                                                    notify.IntuneAssignments.Add(new Notification.IntuneAssignment(assignment.target.groupName, assignment.intent.ToString(), Enums.IntuneAssignmentSource.Static, assignment.target.TargetType));
                                                }
                                            }
                                            else
                                            {
                                                // Even if we don't have any assignments from the config, there might be ADR ones that need to be created.
                                                if (productType == Enums.ProductType.IntuneUpdate && updateADRAssignments.Items.Any())
                                                {
                                                    // With no configured assignments, an update can
                                                    // still receive the assignments produced by its
                                                    // ADRs.
                                                    var addedADRAssignments = await _intuneService.AddAssignment(result.id, updateADRAssignments).ConfigureAwait(false);
                                                    foreach (var assignment in addedADRAssignments)
                                                    {
                                                        notify.IntuneAssignments.Add(new Notification.IntuneAssignment(assignment.target.groupName, assignment.intent.ToString(), Enums.IntuneAssignmentSource.Dynamic, assignment.target.TargetType));
                                                    }
                                                }
                                            }

                                            // A new object gets only the scope tags configured on
                                            // the pattern. The replaced-object branch below merges
                                            // these with the old ones.
                                            if (newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs.Any())
                                            {
                                                // Update Assigned Scope Tags
                                                await UpdateAppRoleScopeTags(result, newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs).ConfigureAwait(false);
                                            }
                                        }
                                        else
                                        {
                                            //accumulate assigned scope tags
                                            List<string> replacedIntuneObjScopeTagIds = new List<string>();

                                            // Scope tags are the union of the configured tags and
                                            // the tags currently on the old object, which are read
                                            // back from the service. For example, configured {1,
                                            // 2} and existing {2, 3} are sent as {1, 2, 3}. If
                                            // both sets are empty, no update call is made.
                                            if (newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs != null && newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs.Any())
                                            {
                                                replacedIntuneObjScopeTagIds.AddRange(newIntuneObj.MatchingSearchPattern.IntuneAppRoleScopeTagIDs);
                                            }

                                            var oldIntuneObj = await _intuneService.GetApplicationByIdAsync(replacedIntuneObj.id)
                                                .ConfigureAwait(false);

                                            if (oldIntuneObj.roleScopeTagIds != null && oldIntuneObj.roleScopeTagIds.Any())
                                            {
                                                replacedIntuneObjScopeTagIds.AddRange(oldIntuneObj.roleScopeTagIds);
                                            }

                                            if (replacedIntuneObjScopeTagIds.Any())
                                            {
                                                // Update Assigned Scope Tags
                                                await UpdateAppRoleScopeTags(result, replacedIntuneObjScopeTagIds.Distinct().ToList()).ConfigureAwait(false);
                                            }

                                            // This resolves the same override-or-tenant choice as
                                            // publishingOptions above.
                                            var publishingOptionsForReplacedApp = newIntuneObj.MatchingSearchPattern.PublishingOptionsOverride ?? _tenant.PublishingSettings;
                                            var performCopyAssignments = ResolveCopyAssignments(publishingOptionsForReplacedApp, productType);

                                            // Custom requirements are copied only in three
                                            // conditions at once. The flags must explicitly say
                                            // not to republish, so missing flags skip this step.
                                            // Requirement copying must be enabled. The old object
                                            // must have rules outside those generated for this
                                            // product's include, exclude and product-id values.
                                            // For updates, the update's own generated rules are
                                            // sent together with the copied ones.
                                            if (currentFlags?.RepublishProduct == false && performCopyRequirements &&
                                                replacedIntuneObj.HasCustomRequirements(
                                                    newIntuneObj.MatchingSearchPattern.Include,
                                                    newIntuneObj.MatchingSearchPattern.Exclude,
                                                    newIntuneObj.MatchingSearchPattern.ProductId.ToString()))
                                            {
                                                _logger?.LogInformation($"Determined that the previous {intuneObjType} has custom requirements that should be copied forward.");

                                                var requirementsToUpdate = new List<RequirementRule>();
                                                
                                                if (productType == Enums.ProductType.IntuneUpdate)
                                                {
                                                    requirementsToUpdate.AddRange(win32LobApp.requirementRules);
                                                }

                                                requirementsToUpdate.AddRange(replacedIntuneObj.GetCustomRequirementRules(
                                                    newIntuneObj.MatchingSearchPattern.Include,
                                                    newIntuneObj.MatchingSearchPattern.Exclude,
                                                    newIntuneObj.MatchingSearchPattern.ProductId.ToString()));

                                                await _intuneService.UpdateRequirementsAsync(result, requirementsToUpdate.ToArray()).ConfigureAwait(false);
                                            }

                                            // A republish that also asks to recreate assignments
                                            // first deletes every assignment on the app. The
                                            // assignments are then rebuilt by the block below,
                                            // because its condition also matches
                                            // RecreateAssignments.
                                            if (currentFlags?.RepublishProduct == true && currentFlags.RepublishFlag?.RecreateAssignments == true)
                                            {
                                                _logger?.LogInformation($"{newIntuneObj.MatchingSearchPattern.Product} set to republish and recreate assignments. Will delete all existing assignments.");
                                                await _intuneService.DeleteAssignment(result.id).ConfigureAwait(false);
                                            }

                                            // Assignments are rebuilt for a normal replacement
                                            // (RepublishProduct false) or when recreation is
                                            // requested. With null flags both comparisons are
                                            // false, so this whole block is skipped, including
                                            // dependencies, superseded-update cleanup, ESP updates
                                            // and deletion of the old object.
                                            if (currentFlags?.RepublishProduct == false || currentFlags?.RepublishFlag?.RecreateAssignments == true)
                                            {
                                                // The old object's current assignments are fetched
                                                // up front. They are used below when copying
                                                // assignments forward.
                                                var replacedIntunepObjAssignment = await _intuneService.GetAssignmentCollection(replacedIntuneObj.id).ConfigureAwait(false);
                                                var replaceIntuneObjAssignmentArray = replacedIntunepObjAssignment.Items;
                                                // For updates on tenants with rules, dynamic
                                                // assignments come from evaluating the rules against
                                                // this package. The collection is empty otherwise,
                                                // and it is also reused as a gate for the
                                                // superseded-update cleanup.
                                                var publishUpdateADRToRemove = new MobileAppAssignmentCollection();
                                                if (_tenant.AutomaticDeploymentRules.Any() && productType == Enums.ProductType.IntuneUpdate)
                                                {
                                                    publishUpdateADRToRemove = IntuneADRHelper.GetAssignmentsFromRuleEvaluation(newIntuneObj.Sdp, _tenant.AutomaticDeploymentRules, _logger);
                                                }
                                                var publishUpdateMatchingPatternToRemove = IntuneADRHelper.ResolveAssignmentsToPublish(publishUpdateADRToRemove, newIntuneObj.MatchingSearchPattern.IntuneAssignments, _logger);
                                                
                                                if (productType == Enums.ProductType.IntuneUpdate)
                                                {
                                                    var updateAssignmentADR = await _intuneService.AddAssignment(result.id, publishUpdateMatchingPatternToRemove[Enums.IntuneAssignmentSource.Dynamic]).ConfigureAwait(false);
                                                    foreach (var assignment in updateAssignmentADR)
                                                    {
                                                        notify.IntuneAssignments.Add(new Notification.IntuneAssignment(assignment.target.groupName, assignment.intent.ToString(), Enums.IntuneAssignmentSource.Dynamic, assignment.target.TargetType));
                                                    }
                                                }

                                                var updateAssignmentApp = await _intuneService.AddAssignment(result.id, publishUpdateMatchingPatternToRemove[Enums.IntuneAssignmentSource.Static]).ConfigureAwait(false);
                                                foreach (var assignment in updateAssignmentApp)
                                                {
                                                    notify.IntuneAssignments.Add(new Notification.IntuneAssignment(assignment.target.groupName, assignment.intent.ToString(), Enums.IntuneAssignmentSource.Static, assignment.target.TargetType));
                                                }

                                                // Existing assignments are copied from the old
                                                // object only when the publishing options allow it.
                                                // Applications copy all of them. Updates first drop
                                                // the ones made redundant by ADRs.
                                                if (performCopyAssignments)
                                                {
                                                    var intuneObjAssignmentsToApply = new MobileAppAssignmentCollection();

                                                    if (productType == Enums.ProductType.IntuneUpdate)
                                                    {
                                                        // The ADR ids are parsed from the old object's
                                                        // notes, which is where the note-building step above
                                                        // appended them.
                                                        var replacedADRAssignmentsToIgnore = IntuneADRHelper.ExtractADRGuid(replacedIntuneObj.notes);

                                                        if (_tenant.AutomaticDeploymentRules.Any())
                                                        {
                                                            // This collection is rebuilt from the ADR ids
                                                            // applied to the new update. The superseded-update
                                                            // check later tests whether it has items.
                                                            publishUpdateADRToRemove = IntuneADRHelper.GetAssignmentsFromADRIds(appliedADRIds, _tenant.AutomaticDeploymentRules, _logger);
                                                        }

                                                        if (appliedADRIds.Any())
                                                        {
                                                            _logger?.LogDebug("Assignment Ids from list of ADR on new app...");
                                                            foreach (var adrId in appliedADRIds)
                                                            {
                                                                _logger?.LogDebug($"{adrId}");
                                                            }
                                                        }

                                                        if (replacedADRAssignmentsToIgnore.Any())
                                                        {
                                                            _logger?.LogDebug("Assignment Ids from the list of ADR on old app...");
                                                            foreach (var adrId in replacedADRAssignmentsToIgnore)
                                                            {
                                                                _logger?.LogDebug($"{adrId}");
                                                            }
                                                        }

                                                        // GetUniqueAssignmentsFromIds compares the old
                                                        // object's ADR ids with the new ones to produce
                                                        // assignments to ignore. RemoveRedundantAssignments
                                                        // then drops those from the old object's assignments
                                                        // before copying.
                                                        var updateADRAssignmentsFromOldApp = IntuneADRHelper.GetUniqueAssignmentsFromIds(replacedADRAssignmentsToIgnore, appliedADRIds, _tenant.AutomaticDeploymentRules);


                                                        if (updateADRAssignmentsFromOldApp.Items.Any())
                                                        {
                                                            _logger?.LogDebug("Resultant assignment Ids to ignore as they are redundant...");
                                                            foreach (var assignment in updateADRAssignmentsFromOldApp.Items)
                                                            {
                                                                _logger?.LogDebug($"{(!string.IsNullOrWhiteSpace(assignment.target.groupId) ? assignment.target.groupId : assignment.target.TargetType.ToString())}");
                                                            }
                                                        }

                                                        intuneObjAssignmentsToApply = IntuneADRHelper.RemoveRedundantAssignments(replaceIntuneObjAssignmentArray, updateADRAssignmentsFromOldApp);
                                                    }
                                                    else
                                                    {
                                                        intuneObjAssignmentsToApply.Items.AddRange(replaceIntuneObjAssignmentArray);
                                                    }
                                                    

                                                    if (intuneObjAssignmentsToApply.Items.Any())
                                                    {
                                                        _logger?.LogDebug("Resultant assignment Ids to process...");
                                                        foreach (var assignment in intuneObjAssignmentsToApply.Items)
                                                        {
                                                            _logger?.LogDebug($"{(!string.IsNullOrWhiteSpace(assignment.target.groupId) ? assignment.target.groupId : assignment.target.TargetType.ToString())}");
                                                        }
                                                    }

                                                    // GetExtraAssignments compares the assignments to
                                                    // copy with the configured ones. The result then
                                                    // excludes every entry whose group id parses as a
                                                    // GUID equal to one already on the new object.
                                                    // Entries with no parsable group id, such as
                                                    // device-wide targets, are never filtered out by
                                                    // this step. The entries that are added are reported
                                                    // as CustomerCreated.
                                                    var extraAssignments = GetExtraAssignments(intuneObjAssignmentsToApply.Items, newIntuneObj.MatchingSearchPattern.IntuneAssignments);

                                                    
                                                    if (extraAssignments.Items.Any())
                                                    {
                                                        // Filter out the Included Group that is a match for the Intune assignment target. Do not re-add these
                                                        var existingAssignments = await _intuneService.GetAssignmentCollection(result.id).ConfigureAwait(false);
                                                        var replacedExtraAssignments = new MobileAppAssignmentCollection(extraAssignments.Items.Where(fItem => !existingAssignments.Items.Any(fFirst => Guid.TryParse(fFirst.target.groupId, out var groupGuid) && Guid.TryParse(fItem.target.groupId, out var itemGroupGuid) && itemGroupGuid == groupGuid)).ToList());

                                                        var finalExtraOldAssignemnts = await _intuneService.AddAssignment(result.id, replacedExtraAssignments).ConfigureAwait(false);
                                                        foreach (var assignment in finalExtraOldAssignemnts)
                                                        {
                                                            notify.IntuneAssignments.Add(new Notification.IntuneAssignment(assignment.target.groupName, assignment.intent.ToString(), Enums.IntuneAssignmentSource.CustomerCreated, assignment.target.TargetType));
                                                        }
                                                    }
                                                }
                                                
                                                // The dependency relationship is copied from the old
                                                // object to the new one only when the options enable
                                                // it and the flags explicitly say not to republish.
                                                if ((ResolveCopyDependencies(publishingOptionsForReplacedApp, productType)) && currentFlags?.RepublishProduct == false)
                                                {
                                                    // copy dependency relationship from old app in Intune to new one
                                                    await _intuneService.UpdateDependenciesAsync(replacedIntuneObj.id, result.id).ConfigureAwait(false);
                                                }

                                                // The published-package list is filtered by source
                                                // before superseded updates are searched. Catalog
                                                // packages look at regular updates, and every other
                                                // source looks at custom updates.
                                                var publishedUpdates = new List<Win32LoBApp>();
                                                if (source == Enums.PackageSource.VELVEREN)
                                                {
                                                    publishedUpdates = IntuneSynchronizationHelper.FilterUpdates(_allPublishedPackages);
                                                    _logger?.LogInformation($"{publishedUpdates.Count} updates are already published in Intune.");
                                                }
                                                else
                                                {
                                                    publishedUpdates = IntuneSynchronizationHelper.FilterCustomUpdates(_allPublishedPackages);
                                                    _logger?.LogInformation($"{publishedUpdates.Count} custom updates are already published in Intune.");
                                                }

                                                var findSupersededPackagesToDelete = GetSupersededUpdatesWithAdrGuid(newIntuneObj, publishedUpdates);

                                                // When assignment deletion is enabled, every
                                                // assignment on the old object is removed.
                                                // Otherwise, an update whose superseded packages
                                                // exist and whose ADRs produced assignments instead
                                                // has its ADR-matching assignments stripped from
                                                // each superseded update.
                                                if (currentFlags?.RepublishProduct == false && ResolveDeleteAssignments(publishingOptionsForReplacedApp, productType))
                                                {   
                                                    await _intuneService.DeleteAssignment(replacedIntuneObj.id).ConfigureAwait(false);
                                                }
                                                else if (currentFlags?.RepublishProduct == false && productType == Enums.ProductType.IntuneUpdate && findSupersededPackagesToDelete.Any() && publishUpdateADRToRemove.Items.Any())
                                                {
                                                    _logger?.LogInformation("Checking for any superseded updates that need to be processed.");

                                                    if (findSupersededPackagesToDelete.Count > 0)
                                                    {
                                                        // This list accumulates across iterations, so each
                                                        // superseded update is matched against the ADR
                                                        // assignments of itself and of every superseded
                                                        // update processed before it.
                                                        List<MobileAppAssignmentCollection> supersededADRAssignments = new List<MobileAppAssignmentCollection>();

                                                        _logger?.LogInformation($"Identified {findSupersededPackagesToDelete.Count} superseded updates that need To be processed.");

                                                        foreach (var supersededIntuneObj in findSupersededPackagesToDelete)
                                                        {
                                                            _logger?.LogInformation($"Identified superseded update {supersededIntuneObj.displayName} [{supersededIntuneObj.id}]");

                                                            supersededADRAssignments.Add(IntuneADRHelper.GetAssignmentsFromADRIds(IntuneADRHelper.ExtractADRGuid(supersededIntuneObj.notes), _tenant.AutomaticDeploymentRules, _logger));

                                                            var supersededIntuneObjAssignments = await _intuneService.GetAssignmentCollection(supersededIntuneObj.id).ConfigureAwait(false);

                                                            var supersededIntuneObjAsignmentsCollection = supersededIntuneObjAssignments.Items;

                                                            // A superseded update with no assignments is
                                                            // skipped, and its notes are left untouched.
                                                            if (supersededIntuneObjAsignmentsCollection == null || supersededIntuneObjAsignmentsCollection.Count == 0)
                                                            {
                                                                _logger?.LogInformation($"No assignments were found on the superseded update {supersededIntuneObj.displayName} [{supersededIntuneObj.id}].");
                                                                continue;
                                                            }

                                                            _logger?.LogInformation($"Identified {supersededIntuneObjAsignmentsCollection.Count} assignments On the superseded update that need To be processed.");

                                                            if (supersededADRAssignments.Any())
                                                            {

                                                                MobileAppAssignmentCollection matchingAssignments = new MobileAppAssignmentCollection();

                                                                matchingAssignments = IntuneADRHelper.GetMatchingAssignments(supersededADRAssignments.SelectMany(collection => collection.Items).ToList(), supersededIntuneObjAsignmentsCollection);

                                                                // Matching assignments are deleted one by one, and
                                                                // the notes are then cut at the first ADR marker.
                                                                // For example, "PmpUpdateId:XPmpAdrId:Y" becomes
                                                                // "PmpUpdateId:X". A failure at any point is logged
                                                                // and processing moves on to the next superseded
                                                                // update.
                                                                try
                                                                {
                                                                    foreach (var assignment in matchingAssignments.Items)
                                                                    {
                                                                        _logger?.LogInformation($"Identified an assignment targeting {assignment.target} on the replaced Intune update with Win32LobApp ID {supersededIntuneObj.id} that matches a dynamic assignment rule. This assignment will be deleted.");
                                                                        await _intuneService.DeleteAssignment(supersededIntuneObj.id, assignment.id).ConfigureAwait(false);
                                                                    }

                                                                    var intuneObjTextPmpNotesId = supersededIntuneObj.notes.Substring(0, supersededIntuneObj.notes.IndexOf("PmpAdrId:"));

                                                                    await _intuneService.UpdateApplicationPropertiesAsync(supersededIntuneObj, new Dictionary<string, string> { { "notes", intuneObjTextPmpNotesId } }).ConfigureAwait(false);
                                                                }
                                                                catch (Exception ex)
                                                                {
                                                                    _logger?.LogError($"An error occurred while deleting an assignment on the superseded update {supersededIntuneObj.displayName} [{supersededIntuneObj.id}]: {ex.Message}");
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        _logger?.LogInformation("No superseded updates were found.");
                                                    }
                                                }

                                                // Enrollment Status Page links move from the old
                                                // application to the new one when the options
                                                // request it. Only application products are
                                                // affected.
                                                if (productType == Enums.ProductType.IntuneApp && publishingOptionsForReplacedApp.UpdateEspAssociation)
                                                {
                                                    var replacedIntuneObjId = replacedIntuneObj.id;
                                                    // Profiles are selected by whether removing the old
                                                    // id from their app list succeeds, so only profiles
                                                    // that listed the old application are changed. The
                                                    // filter runs lazily during the foreach below. The
                                                    // new id is added only if it is not already present,
                                                    // and each changed profile is saved.
                                                    var profilesToChange = (await _intuneService.GetEspProfiles(false).ConfigureAwait(false))?
                                                        .Where(profile => profile.selectedMobileAppIds != null && profile.selectedMobileAppIds.Remove(replacedIntuneObjId));
                                                    
                                                    if (profilesToChange != null)
                                                    {
                                                        foreach (var profile in profilesToChange)
                                                        {
                                                            _logger?.LogInformation($"Removing {replacedIntuneObj.displayName} from Enrollment Status Page: {profile.displayName}");
                                                            profile.selectedMobileAppIds.Remove(replacedIntuneObjId);

                                                            if (!profile.selectedMobileAppIds.Contains(result.id))
                                                            {
                                                                _logger?.LogInformation($"Adding {win32LobApp.displayName} to Enrollment Status Page: {profile.displayName}");
                                                                profile.selectedMobileAppIds.Add(result.id);
                                                            }
                                                            else
                                                            {
                                                                _logger?.LogInformation($"{win32LobApp.displayName} is already associated with Enrollment Status Page: {profile.displayName}");
                                                            }

                                                            await UpdateEspSelectedApps(profile).ConfigureAwait(false);
                                                        }
                                                    }
                                                }

                                                // The old object is deleted only in two cases, and
                                                // both need the flags to explicitly say not to
                                                // republish. An application qualifies when
                                                // application deletion is on with a retention range
                                                // of 0. An update qualifies when update deletion is
                                                // on with a retention range of 0. A retention range
                                                // of 3, for example, keeps the old object here. A
                                                // failed delete is logged and does not fail the
                                                // publish.
                                                if (currentFlags?.RepublishProduct == false &&
                                                    (productType == Enums.ProductType.IntuneApp && publishingOptionsForReplacedApp.DeleteApplications && publishingOptionsForReplacedApp.ApplicationRetentionRange == 0 ||
                                                     productType == Enums.ProductType.IntuneUpdate && publishingOptionsForReplacedApp.DeleteUpdates && publishingOptionsForReplacedApp.UpdateRetentionRange == 0))
                                                {   
                                                    // no replacement, just delete
                                                    _logger?.LogInformation($"Deleting {replacedIntuneObj.displayName}");
                                                    try
                                                    {
                                                        await _intuneService.DeleteApplication(replacedIntuneObj.id).ConfigureAwait(false);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        if (productType == Enums.ProductType.IntuneApp)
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

                                                // This is logged only on the replacement path. A new
                                                // object logs just the generic message below.
                                                _logger?.LogInformation($"Updated {replacedIntuneObj.displayName} [{replacedIntuneObj.id}] with {win32LobApp.displayName} [{result.id}]");
                                            }
                                        }

                                        _logger?.LogInformation("Application sent to Intune server.");

                                        // Success is set only when no exception escaped the steps
                                        // above. Failures swallowed inside the per-category,
                                        // per-ESP, superseded-update and delete catches still
                                        // count as success.
                                        notify.Cause = Enums.Causes.Success;
                                        notify.Status = Enums.PublishingResult.Success;
                                    }
                                    catch(Exception ex)
                                    {
                                        // This catch sets the run-level error message for the
                                        // product type. It also overrides the notification with
                                        // the IntuneWin failure cause and message, whatever step
                                        // actually threw.
                                        if (productType == Enums.ProductType.IntuneApp)
                                        {
                                            Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                        }
                                        else
                                        {
                                            Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                        }

                                        notify.Status = Enums.PublishingResult.Failed;
                                        notify.Cause = Enums.Causes.PackageFileCreationFailed;
                                        notify.ErrorMessage = $"An error occurred while creating an IntuneWinFile: {ex.Message}";
                                        _logger?.LogException("while creating an IntuneWinFile", ex);
                                    }
                                }
                                catch(Exception ex)
                                {
                                    // This reports failures while preparing the package file. The
                                    // innermost exception's message is used so the root cause
                                    // appears in the notification.
                                    if (productType == Enums.ProductType.IntuneApp)
                                    {
                                        Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                    }
                                    else
                                    {
                                        Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                    }

                                    notify.Status = Enums.PublishingResult.Failed;
                                    notify.Cause = Enums.Causes.PackageFileCreationFailed;
                                    notify.ErrorMessage = $"An error occurred while creating a package file - Error: {ex.GetBaseException().Message} ErrorType: {ex.GetTypeFullNameTag()}";
                                    _logger?.LogException("while creating a package file", ex);
                                }
                                
                            }
                            catch(AuthenticodeSignatureException ex)
                            {
                                // This catch stores the signing failure only in
                                // LastIntuneAppsErrorMessage, whatever the product type, without
                                // the type tag used elsewhere.
                                Result.LastIntuneAppsErrorMessage = ex.Message;
                                notify.Status = Enums.PublishingResult.Failed;
                                notify.ErrorMessage = $"An error occurred {Resources.Err_CopyingScripts} {ex.Message}";
                                notify.Cause = Enums.Causes.CodeSigningFailed;
                                _logger?.LogException("while copying Pre/Post Script", ex);
                            }
                            catch(Exception ex)
                            {
                                // Non-signing failures while copying scripts are still reported
                                // under the CodeSigningFailed cause.
                                if (productType == Enums.ProductType.IntuneApp)
                                {
                                    Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                }
                                else
                                {
                                    Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                                }

                                notify.Status = Enums.PublishingResult.Failed;
                                notify.Cause = Enums.Causes.CodeSigningFailed;
                                notify.ErrorMessage = $"An error occurred {Resources.Err_CopyingScripts} {ex.Message}";
                                _logger?.LogException("while copying Pre/Post Script", ex);
                            }
                        }
                        catch(Exception ex)
                        {   
                            // The notification message here omits the exception text. The full
                            // exception goes to the run result and the log.
                            notify.Status = Enums.PublishingResult.Failed;
                            notify.Cause = Enums.Causes.CopyScriptRunnerFailed;
                            notify.ErrorMessage = $"An error occurred {Resources.Err_CopyingScriptRunner}";
                            if (productType == Enums.ProductType.IntuneApp)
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

                // Product flags are reset once processing reaches this point, which includes
                // invalid payloads and failures swallowed by the inner catches. The reset is
                // skipped only when an exception escapes to the outer handlers below. The
                // pattern's ProductId is passed as it stands, without reading its value.
                _coreSettingsService.ResetProductFlags(new ResetFlag(
                    newIntuneObj.MatchingSearchPattern.ProductId,
                    productType,
                    source,
                    _tenant.Id)
                );
                
            }
            catch (CustomAppContentMissingException ex)
            {
                // Missing cloud content for a custom app is reported as DownloadFailed. It is
                // logged as a warning telling the operator to re-upload the app before the next
                // sync, plus a debug line with the server's detail.
                if (productType == Enums.ProductType.IntuneApp)
                {
                    Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                }
                else
                {
                    Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                }

                notify.Status = Enums.PublishingResult.Failed;
                notify.Cause = Enums.Causes.DownloadFailed;
                notify.ErrorMessage = ex.Message;
                _logger?.LogWarning(
                    $"Skipping Intune publishing of {newIntuneObj.Sdp.GetCleanTitle()} because its cloud source file is missing. " +
                    "Repair (re-upload) this custom app in the RallaTix cloud portal, then run another sync");
                _logger?.LogDebug(
                    $"AB#54210 custom app '{ex.ProductName}' (product {ex.ProductId}) content-missing server detail: {ex.ServerDetail}");
            }
            catch (AuthenticodeSignatureException ex)
            {
                // This handles signing failures that escape the inner handlers. Cause is left as
                // it was, and the exception message becomes the notification error.
                if (productType == Enums.ProductType.IntuneApp)
                {
                    Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                }
                else
                {
                    Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                }

                notify.Status = Enums.PublishingResult.Failed;
                notify.ErrorMessage = ex.Message;
                _logger?.LogException("Error creating detection method PowerShell script because code-signing is enabled, but there is no code-signing certificate available. Please review the following article for a resolution https://support.example/ui-doc-no-signing-certificate-for-intune", ex);
            }
            catch (Exception ex)
            {
                // This is the fallback for any other failure that escapes the inner handlers, such
                // as payload retrieval, download or validation errors. Cause is left unchanged.
                if (productType == Enums.ProductType.IntuneApp)
                {
                    Result.LastIntuneAppsErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                }
                else
                {
                    Result.LastIntuneUpdatesErrorMessage = $"{ex.Message}. [UploadIntuneApplication] {ex.GetTypeFullNameTag()}";
                }

                _logger?.LogException("while publishing an Intune application", ex);
                notify.Status = Enums.PublishingResult.Failed;
                notify.ErrorMessage = ex.Message;
            }

            finally
            {
                // The notification is queued on every path. The package's published state mirrors
                // its final status, and it is set on the instance that newIntuneObj refers to at
                // this point, which may be the one substituted during payload retrieval.
                notifier.AddNotification(notify);
                
                newIntuneObj.SuccessfullyPublished =  notify.Status == Enums.PublishingResult.Success;
            }

            return result;
        }
    }
}
