using Microsoft.UpdateServices.Administration;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using AlroRex;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Cloud.Api.Storage;
using AlroRex.Exceptions;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.Internet;
using NorviNor.My.Resources;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using InstallationBehavior = evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior;

namespace NorviNor {

    /// <summary>
    /// Synchronization Helper
    /// </summary>
    public class SynchronizationHelper {
        /// <summary>
        /// Identifies a <see cref="ConfigMgrDelayResolution"/> produced by the product's <c>SccmAppUpgradeDelay</c> override.
        /// </summary>
        public const string PerProductOverrideDelaySource = "per-product override";

        /// <summary>
        /// Identifies a <see cref="ConfigMgrDelayResolution"/> that fell back to the global delay setting.
        /// </summary>
        public const string GlobalSettingDelaySource = "global setting";

        /// <summary>
        /// The resolved ConfigMgr/Intune publishing delay, together with whether it was overridden on the product.
        /// </summary>
        public sealed class ConfigMgrDelayResolution {
            public ConfigMgrDelayResolution(int days, bool isPerProductOverride) {
                Days = days;
                IsPerProductOverride = isPerProductOverride;
            }

            /// <summary>Number of days the ConfigMgr publishing is delayed by.</summary>
            public int Days { get; }

            /// <summary>
            /// <c>True</c> when the delay comes from the product's own override; <c>false</c> when it fell back to the global setting.
            /// </summary>
            public bool IsPerProductOverride { get; }

            /// <summary>Human-readable origin of the delay.</summary>
            public string SourceDescription {
                get {
                    if(!IsPerProductOverride) {
                        return GlobalSettingDelaySource;
                    }
                    return PerProductOverrideDelaySource;
                }
            }
        }

        public static readonly List<string> requiredFiles = new List<string>() { 
            "RallaTix-ScriptRunner.exe",
            "velveren.ScriptRunner.Shared.dll",
            "RallaTix-UINotification.exe",
            "RallaTix-PreventStart.exe"
        };

        private static Encoding utf8EncodingWithoutBom { get; set; } = new UTF8Encoding(false);

        private static readonly ConcurrentDictionary<Guid, CustomAppContentMissingException> _customAppsWithMissingContent = new ConcurrentDictionary<Guid, CustomAppContentMissingException>();

        /// <summary>
        /// Decision on whether a new app should be enrolled, an existing Meta-Only entry upgraded, or nothing done.
        /// </summary>
        public enum AutoEnrollDecision {
            AddNew,
            UpgradeExisting,
            Skip
        }

        /// <summary>
        /// See <see cref="AutoEnrollDecision"/>. A candidate without a ProductId is treated as AddNew
        /// because matching is product-GUID based.
        /// </summary>
        public static AutoEnrollDecision DecideAutoEnrollment(List<TordeNia.SearchPattern> existingPatterns, TordeNia.SearchPattern candidate, bool enrollAsMetadataOnly, out TordeNia.SearchPattern existingMatch) {
            existingMatch = null;
            if(candidate == null || candidate.ProductId.HasValue == false) {
                return AutoEnrollDecision.AddNew;
            }

            if(existingPatterns != null) {
                existingMatch = existingPatterns.FirstOrDefault(ua => ua != null && ua.ProductId.HasValue && ua.ProductId.Value == candidate.ProductId.Value);
            }
            if(existingMatch == null) {
                return AutoEnrollDecision.AddNew;
            }

            if(enrollAsMetadataOnly) {
                return AutoEnrollDecision.Skip;
            }

            if(existingMatch.MetaData) {
                return AutoEnrollDecision.UpgradeExisting;
            }

            return AutoEnrollDecision.Skip;
        }

        /// <summary>
        /// Gets the description of a package, preferring the custom localized description.
        /// </summary>
        /// <param name="app"> <see cref="TordeNia.Package"/>.</param>
        /// <returns>The description to use.</returns>
        public static string GetDescriptionFromApp(TordeNia.Package app) {
            string active_Description = !string.IsNullOrEmpty(app.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedDescription) ? app.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedDescription : app.MatchingSearchPattern.DisplayInfoCollection[0].Description;
            return active_Description;
        }

        /// <summary>
        /// Determines which icon value should be used for a package.
        /// </summary>
        /// <param name="app"><see cref="TordeNia.Package"/>.</param>
        /// <returns>Tuple where Item1 indicates whether the ConfigMgr custom icon should be used and Item2 stores the icon value, custom icon path or URL.</returns>
        public static (bool UseCustomIcon, string IconValue) GetIconToUse(TordeNia.Package app) {
            string iconToUse = null;
            bool useCustomIcon = false;

            if(!string.IsNullOrEmpty(app.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedIcon)) {
                iconToUse = app.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedIcon;
                useCustomIcon = true;
            }

            if(iconToUse == null && !string.IsNullOrEmpty(app.MatchingSearchPattern.DisplayInfoCollection[0].IconURL)) {
                iconToUse = app.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                useCustomIcon = false;
            }

            return (useCustomIcon, iconToUse);
        }

        /// <summary>
        /// Determines whether the configured icon value points to a cloud-hosted asset.
        /// </summary>
        /// <param name="iconValue">Configured icon path or URL from the pattern.</param>
        /// <returns><c>true</c> when the icon is not an HTTP(S) URL, such as the staged file:/// icon path; otherwise, <c>false</c>.</returns>
        public static bool IsCloudHostedIcon(string iconValue) {
            Uri iconUri;
            if(string.IsNullOrWhiteSpace(iconValue)) return false;
            //file:/// and other non-HTTP(S) icon values point to cloud-staged assets.
            return !Uri.TryCreate(iconValue, UriKind.Absolute, out iconUri) || !(iconUri.Scheme == Uri.UriSchemeHttp || iconUri.Scheme == Uri.UriSchemeHttps);
        }


        /// <summary>
        /// Get the application's icon as a Bitmap.
        /// </summary>
        /// <param name="app">Target app</param>
        /// <returns><see cref="System.Drawing.Bitmap"/>.</returns>
        public static System.Drawing.Bitmap GetAppIcon(TordeNia.Package application, string exeFolderPath, DisposableFolder tempFolder, IDownloader downloader, WebDownloadCollection webDomainList, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, string additionalContentRepository, VelverenLogger logger = null) {
            Bitmap appIcon = null;

            (bool useCustomIcon, string iconValue) = GetIconToUse(application);

            //First try See if there's a custom icon specified in the publish request
            if(useCustomIcon) {
                string resolvedPath = ContentPathResolver.Resolve(ContentPathResolver.ResolveRoot(additionalContentRepository), iconValue);
                appIcon = UseCustomIcon(resolvedPath, logger);
            } else if(velverenStorageService != null && IsCloudHostedIcon(iconValue)) {
                //Only custom apps can provide a staged icon asset, currently delivered as file:/// by the cloud service.
                //Public apps will never process this condition
                var cloudIcon = velverenStorageService.DownloadCustomAppIcon(iconValue, cancellationToken).GetAwaiter().GetResult();
                if(cloudIcon != null) {
                    appIcon = ResizeIcon(cloudIcon, 256);
                }
            } else if(!useCustomIcon) {
                //No custom icon was specified in the publish request, see if we can download one for external apps
                appIcon = DownloadIcon(iconValue, tempFolder, downloader, webDomainList, logger);
            }

            // custom app icons are more important so don't override it. The additional Win32 filter exists since winget apps have no icons
            if(appIcon == null && application.Sdp.GetInstallableItemType() == InstallableItemType.Software) {
                //No custom icon, and no icon URL was specified in the publish request, see if we can extract an icon from the primary exe file
                appIcon = ExtractIconFromExe(exeFolderPath, application.Sdp.GetMainFile(), tempFolder, logger);
            }

            return appIcon;
        }

        /// <summary>
        /// Download the application's icon from the web.
        /// </summary>
        /// <param name="iconUrl">Icon URL</param>
        /// <returns><see cref="System.Drawing.Bitmap"/>.</returns>
        static Bitmap DownloadIcon(string iconUrl, DisposableFolder tempFolder, IDownloader downloader, WebDownloadCollection webDomainList, VelverenLogger logger = null) {
            Bitmap result = null;
            Uri location = null;

            try {
                location = new Uri(iconUrl);
                string allSegments = location.Segments[location.Segments.GetUpperBound(0)];
                string destination = Path.Combine(tempFolder.FullName, allSegments);
                downloader.DownloadFile(location, destination);
                webDomainList.UpdateHttpStatus(location, (int)HttpStatusCode.OK);

                using(var streamReader = new StreamReader(destination)) {
                    //Extend the file lock to ensure it doesn't corrupt the processing
                    Bitmap bitmap = new Bitmap(streamReader.BaseStream);
                    result = ResizeIcon(bitmap, 256);
                }
            } catch(WebException ex) {
                logger?.LogException("while downloading an icon", ex);
                if(location != null) {
                    if(ex.Response != null && ex.Response is HttpWebResponse) {
                        HttpStatusCode status_code = ((HttpWebResponse)ex.Response).StatusCode;
                        webDomainList.UpdateHttpStatus(location, (int)status_code);
                    } else {
                        webDomainList.UpdateHttpStatus(location, 999);
                    }
                }
            } catch(Exception ex) {
                logger?.LogException("while downloading an icon", ex);
            }
            return result;
        }

        /// <summary>
        /// Extract an icon from the exe file.
        /// </summary>
        /// <param name="folderName">Folder containing the exe file.</param>
        /// <returns><see cref="System.Drawing.Bitmap"/>.</returns>
        static Bitmap ExtractIconFromExe(string folderName, string filename, DisposableFolder tempFolder, VelverenLogger logger = null) {
            Bitmap result = null;
            string tempExe = Path.Combine(tempFolder.FullName, filename);
            try {
                var fileInfo = new FileInfo(Path.Combine(folderName, filename));
                fileInfo.CopyTo(tempExe);
                result = ResizeIcon(System.Drawing.Icon.ExtractAssociatedIcon(tempExe).ToBitmap(), 128);
            } catch(Exception ex) {
                logger?.LogException("while extracting an icon from en EXE", ex);
            }
            return result;
        }

        /// <summary>
        /// Reads the custom icon from a disk location.
        /// </summary>
        /// <param name="filename">Name of the file info.</param>
        /// <returns><see cref="System.Drawing.Bitmap"/>.</returns>
        static Bitmap UseCustomIcon(string filename, VelverenLogger logger = null) {
            try {
                Bitmap customIcon = new Bitmap(filename);
                int maxSize = Math.Max(customIcon.Width, customIcon.Height);
                switch(true) {
                    case object _ when maxSize > 256:
                        return ResizeIcon(customIcon, 256);
                    case object _ when maxSize > 128:
                        return ResizeIcon(customIcon, 128);
                    default:
                        return customIcon;
                }
            } catch(Exception ex) {
                logger?.LogException("while loading custom icon", ex);
            }
            //When anything goes wrong just return nothing
            return default;
        }

        /// <summary>
        /// Resize a bitmap.
        /// </summary>
        /// <param name="image"><see cref="System.Drawing.Bitmap"/></param>
        /// <param name="size">Largest side in pixels.</param>
        /// <returns><see cref="System.Drawing.Bitmap"/>.</returns>
        static Bitmap ResizeIcon(Bitmap image, float size) {
            float scale = Math.Max(image.Width, image.Height) / size;
            return new Bitmap(image, new Size((int)Math.Round(image.Width / scale), (int)Math.Round(image.Height / scale)));
        }

        /// <summary>
        /// A utility function for getting an app icon as PNG bytes.
        /// </summary>
        /// <param name="app">Target app</param>
        /// <returns>Icon bytes in PNG format.</returns>
        public static byte[] GetIconBytes(TordeNia.Package application, string exeFolderPath, DisposableFolder tempFolder, IDownloader downloader, WebDownloadCollection webDomainList, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, string additionalContentRepository, VelverenLogger logger = null) {
            try {
                var appIcon = GetAppIcon(application, exeFolderPath, tempFolder, downloader, webDomainList, velverenStorageService, cancellationToken, additionalContentRepository, logger);

                if(appIcon != null) {
                    using(var tempIcon = new DisposableFile()) {
                        appIcon.Save(tempIcon.FullName, ImageFormat.Png);
                        return File.ReadAllBytes(tempIcon.FullName);
                    }
                }
            } catch(Exception ex) {
                logger?.LogException(Resources.Err_DownloadingIcon, ex);
            }

            //Icon retrieval is allowed to fail silently as icons are inexpensive and not fundamental to the deployment process
            return null;
        }

        /// <summary>
        /// Determines when processing should be able to resume for an application.
        /// </summary>
        public static DateTime ComputeResumeDate(DateTime cacheFolderCreationTime, int effectiveDelayDays) {
            return cacheFolderCreationTime.AddDays(effectiveDelayDays);
        }

        /// <summary>
        /// Resolves the effective ConfigMgr publishing delay for an application, reading the product's
        /// <c>SccmAppUpgradeDelay</c> override out of the collection of products enabled for deployment.
        /// </summary>
        /// <param name="cachedPattern">Pattern of the application under evaluation; may be <c>null</c>.</param>
        /// <param name="enabledProducts">Collection of products enabled for deployment; may be <c>null</c>.</param>
        /// <param name="globalDelay">Global ConfigMgr delay setting in days.</param>
        /// <returns><see cref="ConfigMgrDelayResolution"/>.</returns>
        public static ConfigMgrDelayResolution ResolveConfigMgrDelay(TordeNia.SearchPattern cachedPattern, IEnumerable<TordeNia.SearchPattern> enabledProducts, int globalDelay) {
            if(cachedPattern?.VendorId != null && cachedPattern.ProductId != null && enabledProducts != null) {
                var searchPattern = enabledProducts.FirstOrDefault(product => product.VendorId ==  cachedPattern.VendorId  && product.ProductId == cachedPattern.ProductId);
                if(searchPattern != null) {
                    return searchPattern.SccmAppUpgradeDelay == null ? new ConfigMgrDelayResolution(globalDelay, false) : new ConfigMgrDelayResolution(searchPattern.SccmAppUpgradeDelay.Value, true);
                }
            }

            return cachedPattern?.SccmAppUpgradeDelay == null ? new ConfigMgrDelayResolution(globalDelay, false) : new ConfigMgrDelayResolution(cachedPattern.SccmAppUpgradeDelay.Value, true);
        }

        /// <summary>
        /// Resolves the effective ConfigMgr publishing delay for an application using the product source of the
        /// provided content.
        /// </summary>
        /// <param name="cachedPattern">Pattern of the application under evaluation; may be <c>null</c>.</param>
        /// <param name="packageSource"><see cref="PackageSource"/> the application's content resolves from.</param>
        /// <param name="velverenApplications">Collection of PMP products enabled for deployment; may be <c>null</c>.</param>
        /// <param name="customApplications">Collection of custom apps enabled for deployment; may be <c>null</c>.</param>
        /// <param name="winGetApplications">Collection of WinGet apps enabled for deployment; may be <c>null</c>.</param>
        /// <param name="globalDelay">Global ConfigMgr delay setting in days.</param>
        /// <returns><see cref="ConfigMgrDelayResolution"/>.</returns>
        public static ConfigMgrDelayResolution ResolveConfigMgrDelay(TordeNia.SearchPattern cachedPattern, PackageSource packageSource, IEnumerable<TordeNia.SearchPattern> velverenApplications, IEnumerable<TordeNia.SearchPattern> customApplications, IEnumerable<TordeNia.SearchPattern> winGetApplications, int globalDelay) {
            IEnumerable<TordeNia.SearchPattern> enabledProducts;
            switch(packageSource) {
                case global::PelbeFen.Enums.PackageSource.CUSTOM:
                    enabledProducts = customApplications;
                    break;
                case global::PelbeFen.Enums.PackageSource.WINGET:
                    enabledProducts = winGetApplications;
                    break;
                default:
                    enabledProducts = velverenApplications;
                    break;
            }
            return ResolveConfigMgrDelay(cachedPattern, enabledProducts, globalDelay);
        }

        /// <summary>
        /// Resolves the effective ConfigMgr publishing delay for an application.
        /// </summary>
        /// <param name="cachedPattern">Pattern of the application under evaluation; may be <c>null</c>.</param>
        /// <param name="enabledProducts">Collection of products enabled for deployment; may be <c>null</c>.</param>
        /// <param name="globalDelay">Global ConfigMgr delay setting in days.</param>
        /// <returns>Effective delay in days - per-product override wins, the global setting is the fallback.</returns>
        public static int ResolveEffectiveConfigMgrDelay(TordeNia.SearchPattern cachedPattern, IEnumerable<TordeNia.SearchPattern> enabledProducts, int globalDelay) {
            return ResolveConfigMgrDelay(cachedPattern, enabledProducts, globalDelay).Days;
        }

        /// <summary>
        /// Composes the message logged for a product whose ConfigMgr publishing delay postpones its processing.
        /// </summary>
        public static string ComposeDelayedProductMessage(string productName, ConfigMgrDelayResolution delay, DateTime? resumeDate, bool alreadyCached) {
            string resumeDescription = resumeDate != null ? new DateTimeOffset(resumeDate.Value).ToString("o", CultureInfo.InvariantCulture) : "an undetermined date";
            string cachedNote = alreadyCached ? " The content is already cached for later publishing." : " Caching content for later publishing.";
            return string.Format("The updating of the ConfigMgr application for {0} is delayed by {1} day(s) ", productName, delay?.Days ?? 0) + "(" + (delay?.SourceDescription ?? GlobalSettingDelaySource) + "). Processing will resume after: " + resumeDescription + "." + cachedNote;
        }

        /// <summary>
        /// Logs that a product's ConfigMgr publishing is delayed along with when processing will resume.
        /// </summary>
        public static void LogDelayedProduct(string productName, ConfigMgrDelayResolution delay, DateTime? resumeDate, bool alreadyCached, VelverenLogger logger = null) {
            logger?.LogInformation(ComposeDelayedProductMessage(productName, delay, resumeDate, alreadyCached));
        }

        /// <summary>
        /// Emits a warning notification for an application whose processing is delayed.
        /// </summary>
        /// <param name="product"><see cref="TordeNia.Package"/>.</param>
        /// <param name="notifier"><see cref="Notificator"/>.</param>
        /// <param name="resumeDate">Date on which processing will resume; <c>null</c> suppresses the notification.</param>
        /// <param name="delay">Resolved delay including its origin, used for the delay log message.</param>
        /// <param name="logger"><see cref="VelverenLogger"/>.</param>
        public static Notification NotifyDelayedProduct(TordeNia.Package product, Notificator notifier, DateTime? resumeDate, ConfigMgrDelayResolution delay, bool alreadyCached, VelverenLogger logger = null) {
            return NotifyDelayedProduct(product, notifier, resumeDate, delay, alreadyCached, true, logger);
        }

        /// <summary>
        /// Overload used by the detection-script recreation path. It emits the same notification
        /// but does not log the ConfigMgr publishing delay.
        /// </summary>
        public static Notification NotifyDelayedProduct(TordeNia.Package product, Notificator notifier, DateTime? resumeDate, VelverenLogger logger = null) {
            return NotifyDelayedProduct(product, notifier, resumeDate, null, true, false, logger);
        }

        private static Notification NotifyDelayedProduct(TordeNia.Package product, Notificator notifier, DateTime? resumeDate, ConfigMgrDelayResolution delay, bool alreadyCached, bool logConfigMgrDelay, VelverenLogger logger) {
            if(!notifier.WarningNotificationExists(TaskKind.ConfigManagerDetection, product.Sdp.Title)) {
                if(logConfigMgrDelay) {
                    LogDelayedProduct(product.MatchingSearchPattern.Product, delay, resumeDate, alreadyCached, logger);
                }
                if(resumeDate != null) {
                    logger?.LogWarning("Product is delayed: " + product.MatchingSearchPattern.Product);
                    logger?.LogWarning("Processing will resume after: " + new DateTimeOffset(((DateTime)resumeDate)).ToString("o", CultureInfo.InvariantCulture));
                    Notification notif = new Notification(TaskKind.ConfigManagerDetection) {
                        Cause = Causes.PUBLISHING_DELAYED,
                        Product = product.MatchingSearchPattern.Product,
                        Title = product.Sdp.Title,
                        Severity = product.Sdp.SecurityRating.ToString(),
                        Classification = product.Sdp.PackageUpdateClassification.ToString(),
                        Vendor = product.MatchingSearchPattern.Vendor,
                        ResumeDate = (DateTime)resumeDate,
                        Status = PublishingResult.WARNING,
                        Version = product.Sdp.Title.ExtractReleaseNumber()
                    };
                    if(product.MatchingSearchPattern.DisplayInfoCollection.Count > 0 && !string.IsNullOrEmpty(product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL)) {
                        notif.IconUrl = product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                    }
                    notifier.AddNotification(notif);
                    return notif;
                }
            }
            return null;
        }

        /// <summary>
        /// Emits a warning notification for an application whose processing is paused.
        /// </summary>
        /// <param name="product"><see cref="TordeNia.Package"/>.</param>
        /// <param name="pauseFlag"><see cref="TordeNia.PauseFlag"/>.</param>
        /// <param name="notifier"><see cref="Notificator"/>.</param>
        /// <param name="logger"><see cref="VelverenLogger"/>.</param>
        public static void NotifyPausedProduct(TordeNia.Package product, TordeNia.PauseFlag pauseFlag, Notificator notifier, TaskKind taskKind, VelverenLogger logger = null) {
            NotifyPausedProduct(product, pauseFlag, notifier, string.Empty, Guid.Empty, taskKind, logger);
        }


        /// <summary>
        /// Creates a "paused" warning notification using optional tenant context.
        /// </summary>
        /// <param name="product">Product whose pause notification is emitted.</param>
        /// <param name="pauseFlag">Pause metadata associated with the product.</param>
        /// <param name="notifier">Notification service used to publish the warning.</param>
        /// <param name="tenantFriendlyName">Tenant display name when tenant-scoped; empty string when not applicable.</param>
        /// <param name="tenantId">Tenant identifier when tenant-scoped; <see cref="Guid.Empty"/> when not applicable.</param>
        /// <param name="taskKind">Task context used when checking/creating the notification.</param>
        /// <param name="logger">Optional logger.</param>
        public static void NotifyPausedProduct(TordeNia.Package product, TordeNia.PauseFlag pauseFlag, Notificator notifier, string tenantFriendlyName, Guid tenantId, TaskKind taskKind, VelverenLogger logger = null) {
            if(!notifier.WarningNotificationExists(taskKind, product.Sdp.Title)) {
                logger?.LogWarning("Product has been paused: " + product.MatchingSearchPattern.Product);
                logger?.LogWarning("Processing will resume after: " + pauseFlag.PauseTimestamp.Value.ToShortDateString());
                Notification notif = new Notification(taskKind) {
                    Cause = Causes.PRODUCT_PAUSED,
                    Product = product.MatchingSearchPattern.Product,
                    Title = product.Sdp.Title,
                    Severity = product.Sdp.SecurityRating.ToString(),
                    Classification = product.Sdp.PackageUpdateClassification.ToString(),
                    Vendor = product.MatchingSearchPattern.Vendor,
                    ResumeDate = pauseFlag.PauseTimestamp.Value,
                    Status = PublishingResult.WARNING,
                };
                if(product.MatchingSearchPattern.DisplayInfoCollection.Count > 0 && !string.IsNullOrEmpty(product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL)) {
                    notif.IconUrl = product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                }

                if(taskKind == TaskKind.ScemIntunePackaging || taskKind == TaskKind.ScemIntuneUpdating) { 
                    notif.TenantFriendlyName = tenantFriendlyName;
                    notif.TenantId = tenantId;
                }

                notifier.AddNotification(notif);
            }
        }

        ///<summary>
        ///Copies RallaTix ScriptRunner application.
        ///</summary>
        public static void CopyScriptRunner(string targetFolderPath, string tenantId = "", VelverenLogger logger = null) {
            logger?.LogInformation("Copying ScriptRunner");
            string currentPath = FileSystem.GetCurrentDirectory();
            foreach(var filename in requiredFiles) {
                CopyRequiredFile(filename, currentPath, targetFolderPath);
            }

            FileInfo info = new FileInfo(Path.Combine(currentPath, "Notification Localizations", !string.IsNullOrWhiteSpace(tenantId) ? tenantId + ".xml" : "GlobalSettings.xml"));
            logger?.LogDebug("Searching for " + info.FullName);
            if(info.Exists) {
                string renamedNotificationLocalizationFile = Path.Combine(targetFolderPath, "NotificationLocalization.xml");
                info.CopyTo(renamedNotificationLocalizationFile, true);
            } else {
                logger?.LogDebug(string.Format("{0} cannot be found. This is expected if Default settings for Manage Conflicting Processes are not configured.", info));
            }
        }

        ///<summary>
        ///Copies a specified file.
        ///</summary>
        static void CopyRequiredFile(string sourceFilename, string sourceFolderPath, string targetFolderPath) {
            FileInfo evlaDex = new FileInfo(Path.Combine(sourceFolderPath, sourceFilename));
            string destFileName = Path.Combine(targetFolderPath, evlaDex.Name);
            evlaDex.CopyTo(destFileName, true);
        }

        /// <summary>
        /// Copies all appropriate script files to the substituted folder destination.
        /// </summary>
        /// <param name="destinationFolder">Target path</param>
        public static void CopyScriptFiles(TordeNia.SearchPattern pattern, string destinationFolder, string certThumbprint, string storeName, string timestampServerUrl, bool enforceTimestamping, string tempFolderLocation, bool signDetectionSCripts, IDownloader Downloader, ICertificateValidationManager certificateValidator, string additionalContentRepository, VelverenLogger logger = null) {
            var root = ContentPathResolver.ResolveRoot(additionalContentRepository);
            string destFileName = string.Empty;
            string resolvedPath = ContentPathResolver.Resolve(root, pattern.PreCommand);
            if(!string.IsNullOrEmpty(resolvedPath)) {
                destFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPath).Name);
                if(!File.Exists(destFileName)) {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PreCommand] " + resolvedPath);
                    File.Copy(resolvedPath, destFileName);
                } else {
                    logger?.LogDebug(destFileName + " is already in the folder.");
                }
            }

            //Pre script - uninstall option
            resolvedPath = ContentPathResolver.Resolve(root, pattern.PreCommandUninstall);
            if(!string.IsNullOrEmpty(resolvedPath)) {
                destFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPath).Name);
                if(!File.Exists(destFileName)) {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PreCommandUninstall] " + resolvedPath);
                    File.Copy(resolvedPath, destFileName);
                } else {
                    logger?.LogDebug(destFileName + " is already in the folder.");
                }
            }

            //Post script
            resolvedPath = ContentPathResolver.Resolve(root, pattern.PostCommand);
            if(!string.IsNullOrEmpty(resolvedPath)) {
                destFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPath).Name);
                if(!File.Exists(destFileName)) {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PostCommand] " + resolvedPath);
                    File.Copy(resolvedPath, destFileName);
                } else {
                    logger?.LogDebug(destFileName + " is already in the folder.");
                }
            }

            //Post script - uninstall option
            resolvedPath = ContentPathResolver.Resolve(root, pattern.PostCommandUninstall);
            if(!string.IsNullOrEmpty(resolvedPath)) {
                destFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPath).Name);
                if(!File.Exists(destFileName)) {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PostCommandUninstall] " + resolvedPath);
                    File.Copy(resolvedPath, destFileName);
                } else {
                    logger?.LogDebug(destFileName + " is already in the folder.");
                }
            }

            //Recommended pre script
            if(pattern.IsRecommendedPreScriptAccepted && !string.IsNullOrEmpty(pattern.RecommendedPreScriptPath)) {
                logger?.LogInformation(Resources.Info_CopyingRecommendedPrescript + " " + pattern.RecommendedPreScriptPath);
                SynchronizationHelper.DownloadCloudScript(pattern.RecommendedPreScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }
            //Recommended post script
            if(pattern.IsRecommendedPostScriptAccepted && !string.IsNullOrEmpty(pattern.RecommendedPostScriptPath)) {
                logger?.LogInformation(Resources.Info_CopyingRecommendedPostscript + " " + pattern.RecommendedPostScriptPath);
                SynchronizationHelper.DownloadCloudScript(pattern.RecommendedPostScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }
            //Required pre script
            if(!string.IsNullOrEmpty(pattern.RequiredPreScriptPath)) {
                logger?.LogInformation(Resources.Info_CopyingRequiredPrescript + " " + pattern.RequiredPreScriptPath);
                SynchronizationHelper.DownloadCloudScript(pattern.RequiredPreScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }

            //Required post script
            if(!string.IsNullOrEmpty(pattern.RequiredPostScriptPath)) {
                logger?.LogInformation(Resources.Info_CopyingRequiredPostscript + " " + pattern.RequiredPostScriptPath);
                SynchronizationHelper.DownloadCloudScript(pattern.RequiredPostScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }
        }

        /// <summary>
        /// Copies one or all required or recommended script files to the substituted folder destination.
        /// </summary>
        /// <param name="scriptPath">Path to the source pre or post script file.</param>
        /// <param name="destinationFolder">Destination folder path.</param>
        /// <param name="certThumbprint">Thumbprint of the signing certificate.</param>
        /// <param name="storeName">Name of the certificate store the signing certificate is located in.</param>
        /// <param name="timestampServerUrl">Url of the timestamping server.</param>
        /// <param name="enforceTimestamping">Determines if the timestamping of files (including the digital signature) should be enforced.</param>
        /// <param name="tempFolderLocation">Location of the folder where temporary files should be placed.</param>
        /// <param name="signDetectionScripts">Determines if the pre or post script, which is downloaded from the cloud, should be replaced and re-signed with the <paramref name="certThumbprint"/> and the <paramref name="storeName"/> located in the certificate store. </param>
        /// <param name="downloader">Reference to an IPMPC downloader class</param>
        private static void DownloadCloudScript(string scriptPath, string destinationFolder, string certThumbprint, string storeName, string timestampServerUrl, bool enforceTimestamping, string tempFolderLocation, bool signDetectionScripts, IDownloader downloader, ICertificateValidationManager certificateValidator, VelverenLogger logger = null) {
            Uri uriSource = new Uri(scriptPath);
            using(var tempFolder = new DisposableFolder(tempFolderLocation)) {
                string filename = uriSource.Segments[uriSource.Segments.GetUpperBound(0)];
                string tempPath = Path.Combine(tempFolder.FullName, filename);
                FileInfo destination = new FileInfo(Path.Combine(destinationFolder, filename));


                PayloadFile payloadFile = new PayloadFile() {
                    CacheFile = false,
                    DestinationFile = new FileInfo(tempPath),
                    ExpectedDigest = string.Empty,
                    FileId = Guid.NewGuid(),
                    Source = uriSource,
                    Title = filename
                };

                if(!destination.Exists) {
                    downloader.DownloadFile(uriSource, tempPath);

                    //Validate the digital signature of the script.
                    if(certificateValidator.ValidateFileSignature(tempPath)) {
                        logger?.LogDebug(filename + " is signed by RallaTix");
                        //Re-sign the script (remove any existing signature and create a new one at the end of the file) if there is a custom certificate specified.
                        if(signDetectionScripts) {
                            logger?.LogDebug("Checking if a certificate was provided for resigning");
                            if(!string.IsNullOrEmpty(certThumbprint) && !string.IsNullOrEmpty(storeName)) {
                                logger?.LogDebug("Certificate provided, removing the original signature and signing the script");
                                logger?.LogDebug("Removing digital signature");
                                SynchronizationHelper.RemoveDigitalSignature(tempPath);
                                logger?.LogDebug("Signing the script");
                                SynchronizationHelper.SignDetectionScript(tempPath, certThumbprint, storeName, timestampServerUrl, enforceTimestamping);
                            } else 
                            {
                                logger?.LogDebug("No certificate provided, leaving the original signature");
                            }
                        } else {
                            logger?.LogDebug("Code signing disabled in Intune options, leaving the original signature");
                        }

                        //Copy the script to the destination used for packing.
                        logger?.LogDebug("Copying file into the final destination");
                        File.Copy(tempPath, destination.FullName);
                    } else {
                        logger?.LogWarning(Resources.Warning_FileNotTrusted);
                        throw new InvalidOperationException($"{Resources.Warning_FileNotTrusted} - [Source: {uriSource}]");
                    }
                } else {
                    logger?.LogDebug(destination.Name + " is already in the folder.");
                }
            }
        }

        /// <summary>
        /// Removes the existing digital signature from a PoSHScript.
        /// </summary>
        /// <param name="filePath">Path to the powershell file.</param>
        private static void RemoveDigitalSignature(string filePath) {
            FileInfo info = new FileInfo(filePath);
            string fileContent = string.Empty;
            using(StreamReader sr = new StreamReader(filePath)) {
                fileContent = sr.ReadToEnd();
            }
            int signatureBegin = fileContent.LastIndexOf("# SIG # Begin signature block");

            if(signatureBegin != -1) {
                using(var tempDestinationfile = new DisposableFile(info.DirectoryName)) {
                    using(StreamWriter sw = new StreamWriter(tempDestinationfile.FullName)) {
                        sw.Write(fileContent.Substring(0, signatureBegin));
                    }
                    info.Delete();

                    using(var deletionTimeout = new CancellationTokenSource(TimeSpan.FromSeconds(10))) {
                        do {
                            info.Refresh();
                            if(!info.Exists){ break; } else { Thread.Sleep(500); }
                        } while(!deletionTimeout.Token.IsCancellationRequested);
                    }

                    File.Move(tempDestinationfile.FullName, info.FullName);
                }
            }
        }

        /// <summary>
        /// Update the pre or post script file using the substituted path to the cloud service source  File 
        /// </summary>
        /// <param name="packageFile">Reference the custom package file</param>
        /// <param name="application">Reference the software distribution package</param>
        /// <param name="folderPath">Destination path for the script file</param>
        /// <param name="position">Position of the script (pre or post script) to refresh.</param>
        /// <param name="logger">Velveren Logger reference</param>
        public static bool UpdateCloudScriptFile(AppSettings packageFile, TordeNia.Package application, string folderPath, PrePostScriptType position, System.Security.Cryptography.X509Certificates.X509Certificate2 certificate, string storeName, string timestampServerUrl, bool enforceTimestamping, string tempFolderLocation, bool signDetectionSCripts, IDownloader downloader, ICertificateValidationManager certificateValidator, VelverenLogger logger = null) {
            logger?.LogDebug($"Looking if {position} needs to be changed for [{application.Sdp.GetCleanTitle()}]");
            bool result = false;

            //Parse the string into its delimited values.
            string[] commandLineArguments = packageFile.CommandLine.Split(CustomActionArguments.CommandLineSeparator);
            var customActionArgs = new CustomActionArguments(ref commandLineArguments);

            string currentFilePath = customActionArgs.GetScriptName(position);
            //Compare the substituted record for the script file to the file listed as a custom action and the patterns script path listed for the specified pre/post script file  
            string selectedScriptFile = application.MatchingSearchPattern.GetScriptName(position);

            if(!string.IsNullOrWhiteSpace(selectedScriptFile)) {
                FileInfo filename = ResolveCloudScriptFileInfo(selectedScriptFile, folderPath);
                switch(position) {
                    //Pre Script
                    case PrePostScriptType.PRESCRIPT:
                        if(application.MatchingSearchPattern.IsRecommendedPreScriptAccepted) {
                            if(!filename.Exists || !selectedScriptFile.EndsWith(currentFilePath,StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(currentFilePath)) {
                                DownloadCloudScript(selectedScriptFile, folderPath, certificate != null ? certificate.Thumbprint : "", storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                                result = true;
                            }
                        }
                        break;
                    //Pre Script Required
                    case PrePostScriptType.PRESCRIPTREQUIRED:
                        if(!filename.Exists || !selectedScriptFile.EndsWith(currentFilePath, StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(currentFilePath)) {
                            DownloadCloudScript(selectedScriptFile, folderPath, certificate != null ? certificate.Thumbprint : "", storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                            result = true;
                        }
                        break;
                    //Post Script
                    case PrePostScriptType.POSTSCRIPT:
                        if(application.MatchingSearchPattern.IsRecommendedPostScriptAccepted) {
                            if(!filename.Exists || !selectedScriptFile.EndsWith(currentFilePath,StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(currentFilePath)) {
                                DownloadCloudScript(selectedScriptFile, folderPath, certificate != null ? certificate.Thumbprint : "", storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                                result = true;
                            }
                        }
                        break;
                    //Post Script Required
                    case PrePostScriptType.POSTSCRIPTREQUIRED:
                        if(!filename.Exists || !selectedScriptFile.EndsWith(currentFilePath, StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(currentFilePath)) {
                            DownloadCloudScript(selectedScriptFile, folderPath, certificate != null ? certificate.Thumbprint : "", storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                            result = true;
                        }
                        break;
                    default:
                        logger?.LogWarning($"{position} passed into UpdateCloudScriptFile. Please use UpdateScriptFileInstead");
                        break;
                }
            } //if selected script file
            return result;
        }

        /// <summary>
        /// Used to generate the file info object for a recommended script file.
        /// </summary>
        /// <param name="scriptPath">Source path or url for a script.</param>
        /// <param name="destinationFolder">Destination folder path.</param>
        /// <returns><see cref="System.IO.FileInfo"/>.</returns>
        private static FileInfo ResolveCloudScriptFileInfo(string scriptPath, string destinationFolder) {
            Uri uriSource = new Uri(scriptPath);
            string filename = uriSource.Segments[uriSource.Segments.GetUpperBound(0)];
            return new FileInfo(Path.Combine(destinationFolder, filename));
        }

        /// <summary>
        /// Do what we need to do to get the file signed and the original encoding preserved to ensure the ConfigMgr offline evaluation process doesn't trip out.
        /// </summary>
        /// <param name="filename">Full path of the file info.</param>
        public static string SignDetectionScript(string filename, string certThumbprint, string storeName, string timestampServerUrl, bool enforceTimestamping, bool useSccmEncoding = false) {
            //Do the sign
            AlroRex.Certificate.CertManager.SignTextFile(filename, timestampServerUrl, certThumbprint, storeName, enforceTimestamping);
            string signedContent = FileSystem.GetFileContent(filename, useSccmEncoding);
            byte[] bytes = useSccmEncoding ? Encoding.GetEncoding(1252).GetBytes(signedContent) : utf8EncodingWithoutBom.GetBytes(signedContent);

            StringBuilder sb = new StringBuilder(signedContent);
            sb.Append("\r\n\r\n# ENCODEDSCRIPT # Begin Configuration Manager encoded script block # ");
            sb.Append(Convert.ToBase64String(bytes));
            sb.Append(" # ENCODEDSCRIPT# End Configuration Manager encoded script block\r\n\r\n");

            return sb.ToString();
        }

        /// <summary>
        /// Copies a transform file from a specific path to the indicated deployment folder.
        /// </summary>
        /// <param name="package">A <see cref="TordeNia.Package"/></param>
        /// <param name="binFolderPath">Folder path.</param>
        /// <param name="logger">Velveren Logger reference</param>
        public static void CopyTransformFiles(TordeNia.Package package, string binFolderPath, string additionalContentRepository, VelverenLogger logger = null)
        {
            InstallableItemType installerType = package.Sdp.GetInstallableItemType();
            if(!string.IsNullOrEmpty(package.MatchingSearchPattern.TransformFile)) {
                if(installerType == InstallableItemType.Installer || installerType == InstallableItemType.MSP) {
                    var root = ContentPathResolver.ResolveRoot(additionalContentRepository);
                    TransformFile transformFileInfo = new TransformFile(ContentPathResolver.Resolve(root, package.MatchingSearchPattern.TransformFile), ContentPathResolver.Resolve(root, package.MatchingSearchPattern.CabTransformFile));
                    transformFileInfo.CopyTo(binFolderPath, logger);
                }
            }
        }

        /// <summary>
        /// Create an AppSettings configuration structure to transport information about a publishing operation to the ScriptRunner to ensure it can validate it.
        /// </summary>
        /// <param name="application"><see cref="TordeNia.Package"/></param>
        /// <param name="path">Path to the package file.</param>
        /// <param name="customActionArgs"><see cref="CustomActionArguments"/></param>
        /// <param name="logger"><see cref="VelverenLogger"/>.</param>
        public static void CreatePackageFile(TordeNia.Package application, string path, CustomActionArguments customActionArgs, VelverenLogger logger = null) {
            CreatePackageFile(application, path, string.Empty, customActionArgs, logger);
        }
        /// <summary>
        /// Create an AppSettings configuration structure to transport information about a publishing operation to the ScriptRunner to ensure it can validate it.
        /// </summary>
        /// <param name="application"><see cref="TordeNia.Package"/></param>
        /// <param name="path">Path to the package file.</param>
        /// <param name="packageId">GUId of package file</param>
        /// <param name="customActionArgs"><see cref="CustomActionArguments"/></param>
        /// <param name="logger"><see cref="VelverenLogger"/>.</param>
        public static void CreatePackageFile(TordeNia.Package application, string path, string packageId, CustomActionArguments customActionArgs, VelverenLogger logger = null) {
            string vendor = application.MatchingSearchPattern.Vendor;
            string product = application.MatchingSearchPattern.Product;
            logger?.LogInformation(Resources.Info_CreatingPackageFileFor + product + " using source path " + path);
            var appSettings = new AppSettings(path) {
                VendorName = vendor,
                ProductName = product,
                ApplicationNameFilter = application.MatchingSearchPattern.SqlSearchInclude,
                ApplicationNameExclude =  application.MatchingSearchPattern.SqlSearchExclude,
                ApplicationRegExNameFilter = application.MatchingSearchPattern.RegexAppToSearch,
                ApplicationVersionFilter = application.Sdp.GetCleanTitle().ExtractReleaseNumber(),
                ApplicationMajorVersionFilter = application.MatchingSearchPattern.SqlSearchVersionInclude,
                SilentUninstallArg = application.MatchingSearchPattern.SilentUninstallArg,
                EnforcedUninstallArgument = application.MatchingSearchPattern.EnforcedUninstallArgument,
                UseUninstallString = application.MatchingSearchPattern.UseUninstallString,
                UninstallUseMainFile = application.MatchingSearchPattern.UninstallUseMainFile,
                CommandLine = customActionArgs.GetDelimitedCommandLine(),
                InstallationBehavior = application.MatchingSearchPattern.AppInstallBehavior,
                SQLSearchTargets = application.MatchingSearchPattern.SqlSearchTarget,
                PackageID = packageId
            };

            appSettings.SaveWithRetry();
        }

        /// <summary>
        /// Copies the additional files from the FTP server from the list of file names.
        /// </summary>
        /// <param name="fileList">List of file names.</param>
        /// <param name="folderPath">Target path.</param>
        public static void CopyAdditionalFiles(List<string> fileList, string folderPath, string additionalContentRepository, VelverenLogger logger = null)
        {
            DirectoryInfo packagingFolder = new DirectoryInfo(folderPath);
            if(!packagingFolder.Exists) {
                packagingFolder.Create();
            }
            var root = ContentPathResolver.ResolveRoot(additionalContentRepository);

            foreach(var filename in fileList) {
                FileInfo sourcePath = new FileInfo(ContentPathResolver.Resolve(root, filename));
                string destPath = Path.Combine(folderPath, sourcePath.Name);
                if(sourcePath.Exists) {
                    if(!File.Exists(destPath)) {
                        logger?.LogDebug("Copying file: " + sourcePath.FullName);
                        sourcePath.CopyTo(destPath);
                    } else {
                        logger?.LogDebug(destPath + " is already in the folder.");
                    }
                } else {
                    logger?.LogWarning("Unable to find " + sourcePath.FullName);
                    throw new FileNotFoundException("Additional file ["+ sourcePath.FullName + "] not found");
                }
            }
        }

        /// <summary>
        /// Copies the additional folders from the FTP server from the list of folder names.
        /// </summary>
        /// <param name="folderList">List of folder names.</param>
        /// <param name="folderPath">Target path.</param>
        /// <param name="logger">Velveren Logger reference</param>
        public static void CopyAdditionalFolders(List<string> folderList, string folderPath, string additionalContentRepository, VelverenLogger logger = null)
        {
            DirectoryInfo packagingFolder = new DirectoryInfo(folderPath);
            DirectoryInfo sourcePath;

            var root = ContentPathResolver.ResolveRoot(additionalContentRepository);
            foreach(var folder in folderList) {
                sourcePath = new DirectoryInfo(ContentPathResolver.Resolve(root, folder));
                if(sourcePath.Exists) {
                    logger?.LogDebug("Copying folder: " + sourcePath.FullName);
                    sourcePath.CopyTo(packagingFolder, false, true);
                } else {
                    logger?.LogWarning("Unable to find " + sourcePath.FullName);
                    throw new DirectoryNotFoundException("Additional folder ["+ sourcePath.FullName + "] not found");
                }
            }
        }

        /// <summary>
        /// Copies the company logo image file from the FTP server to the substituted folder.
        /// </summary>
        /// <param name="folderPath">Target path.</param>
        /// <param name="companyLogoImagePath">Company logo source file path or URL.</param>
        /// <param name="logger">Velveren Logger reference</param>
        public static void CopyCompanyLogo(string folderPath, string companyLogoImagePath, string additionalContentRepository, VelverenLogger logger = null)
        {
            try {
                var root = ContentPathResolver.ResolveRoot(additionalContentRepository);
                var logoSource = ContentPathResolver.Resolve(root, companyLogoImagePath);
                FileInfo logo = new FileInfo(logoSource);
                var destinationFileName = Path.Combine(folderPath, "CompanyLogo");
                logo.CopyTo(destinationFileName, true);
            } catch(Exception ex) {
                logger?.LogException("while copying company logo image.", ex);
            }
        }

        /// <summary>
        /// Get the appropriate value(s) for the InstallationBehavior to use as part of the Powershell detection script.
        /// </summary>
        /// <param name="installationBehavior">Installation behavior of the software title <see cref="global::evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior"/></param>
        /// <returns><see cref="System.String"/></returns>
        public static string ResolveRegHivesToSearch(InstallationBehavior installationBehavior) {
            string hivesToSearch = string.Empty;
            switch(installationBehavior) {
                case InstallationBehavior.InstallForAllUsers:
                    hivesToSearch = "'HKLM'";
                    break;
                case InstallationBehavior.InstallForUserOnly:
                    hivesToSearch = "'HKCU'";
                    break;
                case InstallationBehavior.InstallForSystem:
                    hivesToSearch = "'HKLM','HKCU'";
                    break;
            }
            return hivesToSearch;
        }

        /// <summary>
        /// Create the content for the ConfigMgr version of the PowerShell detection script.
        /// </summary>
        /// <param name="powerShellInfo">Values to substitute into the script template.</param>
        /// <param name="templateStream">Stream of the script template.</param>
        /// <param name="logger">Velveren Logger reference</param>
        /// <returns><see cref="System.String"/></returns>
        public static string CreateConfigMgrPowerShellDetectionScript(PowershellDetectionScriptInfo powerShellInfo, Stream templateStream, VelverenLogger logger = null) {
            logger?.LogInformation(String.Format("Creating ConfigMgr PowerShell {0} script.", powerShellInfo.Purpose));
            string fileContent = string.Empty;
            using(var powerShellStream = templateStream) {
                using(StreamReader srInput = new StreamReader(powerShellStream)) {
                    fileContent = srInput.ReadToEnd();
                    fileContent = fileContent.Replace("@AppToSearch", powerShellInfo.SqlSearchInclude.Replace("%", "*").Replace("_", "?"));
                    fileContent = fileContent.Replace("@AppToAvoid", powerShellInfo.SqlSearchExclude.Replace("%", "*").Replace("_", "?"));
                    fileContent = fileContent.Replace("@AppMSICodeToSearch", powerShellInfo.MsiCode);
                    fileContent = fileContent.Replace("@AppVersionToSearch", powerShellInfo.AppVersion);
                    fileContent = fileContent.Replace("@AppVersionFilter", powerShellInfo.AppVersionFilter.Replace("%", "*").Replace("_", "?"));
                    fileContent = fileContent.Replace("@Architecture", powerShellInfo.Architecture);
                    fileContent = fileContent.Replace("@Purpose", powerShellInfo.Purpose.ToString());
                    var hivesToSearch = ResolveRegHivesToSearch(powerShellInfo.InstallationBehavior);
                    fileContent = fileContent.Replace("@HivesToSearch", hivesToSearch);
                    fileContent = fileContent.Replace("@InstallerType", powerShellInfo.ExpectedRegistryKeyType.ToString());
                    fileContent = fileContent.Replace("@RegexAppToSearch", Convert.ToBase64String(Encoding.UTF8.GetBytes(powerShellInfo.RegexAppToSearch)));
                    if(powerShellInfo.RegKeyDetection.Any()) {
                        fileContent = fileContent.Replace("@RegKeyDetection", GetRegKeyDetectionHashTable(powerShellInfo.RegKeyDetection));
                    } else { 
                        fileContent = fileContent.Replace("@RegKeyDetection", "@{}");
                    }
                    if(powerShellInfo.SystemComponent.HasValue) {
                        fileContent = fileContent.Replace("@SystemComponent", powerShellInfo.SystemComponent.Value.ToString());
                    } else {
                        fileContent = fileContent.Replace("@SystemComponent", "-1");
                    }
                }
            }
            return fileContent;
        }

        /// <summary>
        ///  Create the content for the Intune version of the PowerShell detection script
        /// </summary>
        /// <param name="powerShellInfo">Values to substitute into the script template.</param>
        /// <param name="logName">Name of log where validation messages should be written.</param>
        /// <param name="templateStream">Stream of the script template.</param>
        /// <param name="logger">Velveren Logger reference</param>
        /// <returns><see cref="System.String"/></returns>
        public static string CreateIntunePowerShellScript(PowershellDetectionScriptInfo powerShellInfo, string logName, Stream templateStream, VelverenLogger logger = null) {
            logger?.LogInformation(String.Format("Creating Intune PowerShell {0} script.", powerShellInfo.Purpose));
            string fileContent = string.Empty;
            var asm = Assembly.GetExecutingAssembly();
            using(var powerShellStream = templateStream) {
                using(StreamReader srInput = new StreamReader(powerShellStream)) {
                    fileContent = srInput.ReadToEnd();
                    fileContent = fileContent.Replace("<LogName>", logName);
                    fileContent = fileContent.Replace("<AppToFind>", powerShellInfo.SqlSearchInclude.Replace("%", "*").Replace("_", "?"));
                    fileContent = fileContent.Replace("<AppNameToExclude>", powerShellInfo.SqlSearchExclude.Replace("%", "*").Replace("_", "?"));
                    fileContent = fileContent.Replace("<Purpose>", powerShellInfo.Purpose.ToString());
                    fileContent = fileContent.Replace("<RegexAppToSearch>", Convert.ToBase64String(Encoding.UTF8.GetBytes(powerShellInfo.RegexAppToSearch)));
                    switch(powerShellInfo.ExpectedRegistryKeyType) {
                        case PowershellDetectionScriptInfo.RegistryKeyValidation.Msi:
                            fileContent = fileContent.Replace("<MsiRequirementValidation>", "-and[bool]($_.pschildname-as[guid]-is[guid])");
                            break;
                        case PowershellDetectionScriptInfo.RegistryKeyValidation.Exe:
                            fileContent = fileContent.Replace("<MsiRequirementValidation>", "-and![bool]($_.pschildname-as[guid]-is[guid])");
                            break;
                        default:
                            fileContent = fileContent.Replace("<MsiRequirementValidation>", string.Empty);
                            break;
                    }
                    switch (powerShellInfo.Purpose) {
                        case PowershellDetectionScriptInfo.ScriptPurpose.Detection:
                            fileContent = fileContent.Replace("<MSIProductCode>", powerShellInfo.MsiCode);
                            fileContent = fileContent.Replace("<ComparisonOperator>", "-ge");
                            fileContent = fileContent.Replace("<ExpectedOutput>", "Detected");
                            break;
                        case PowershellDetectionScriptInfo.ScriptPurpose.Requirement:
                            fileContent = fileContent.Replace("<MSIProductCode>", string.Empty);
                            fileContent = fileContent.Replace("<ComparisonOperator>", "-lt");
                            fileContent = fileContent.Replace("<ExpectedOutput>", "Applicable");
                            break;
                    }

                    fileContent = fileContent.Replace("<AppVersionToSearch>", powerShellInfo.AppVersion);
                    fileContent = fileContent.Replace("<AppVersionFilter>", powerShellInfo.AppVersionFilter.Replace("%", "*").Replace("_", "?"));
                    switch(powerShellInfo.Architecture ?? "") {
                        case "x64":
                            fileContent = fileContent.Replace("<ArchitectureKeys>", "'software'");
                            fileContent = fileContent.Replace("<64on32Exit>", "if([IntPtr]::Size-eq4){exit 0};");
                            break;
                        case "x86":
                            fileContent = fileContent.Replace("<ArchitectureKeys>", "$(if([IntPtr]::Size-eq4){'SOFTWARE'}else{'SOFTWARE\\wow6432node'})");
                            fileContent = fileContent.Replace("<64on32Exit>", string.Empty);
                            break;
                        default:
                            fileContent = fileContent.Replace("<ArchitectureKeys>", "'software',$(if([IntPtr]::Size-eq8){'SOFTWARE\\WOW6432NODE'})");
                            fileContent = fileContent.Replace("<64on32Exit>", string.Empty);
                            break;
                    }
                    var hivesToSearch = ResolveRegHivesToSearch(powerShellInfo.InstallationBehavior);
                    fileContent = fileContent.Replace("<HivesToSearch>", hivesToSearch);
                    if(powerShellInfo.RegKeyDetection.Any()) {
                        fileContent = fileContent.Replace("<RegKeyDetection>", powerShellInfo.ResolveRegKeyDetection());
                    } else {
                        fileContent = fileContent.Replace("<RegKeyDetection>", string.Empty);
                    }

                    if(powerShellInfo.SystemComponent.HasValue) {
                        fileContent = fileContent.Replace("<SystemComponentPropertySelect>", ",($q='SystemComponent')");
                        fileContent = fileContent.Replace("<SystemComponentProperty>", ",@{l='s';e={[int]$_.$q}}");
                        fileContent = fileContent.Replace("<SystemComponentValidation>", String.Format(@"-and$_.s-eq{0}", powerShellInfo.SystemComponent));
                    } else {
                        fileContent = fileContent.Replace("<SystemComponentPropertySelect>", string.Empty);
                        fileContent = fileContent.Replace("<SystemComponentProperty>", string.Empty);
                        fileContent = fileContent.Replace("<SystemComponentValidation>", string.Empty);
                    }

                }
            }
            logger?.LogDebug(String.Format(@"Intune detection script is {0} bytes long.", fileContent.Length));

            if(IntuneSynchronizationHelper.IsCursedNumber(fileContent.Length)) {
                fileContent = fileContent + " ";
            }

            return fileContent;
        }

        /// <summary>
        /// Convert a collection of registry validations into a valid PowerShell HashTable object.
        /// </summary>
        /// <param name="regKeyDetection">Collection of <see cref="RegistryDetection"/> objects.</param>
        /// <returns><see cref="System.String"/>.</returns>
        private static string GetRegKeyDetectionHashTable(List<RegistryDetection> regKeyDetection) {
            StringBuilder sb = new StringBuilder();

            //Hash1 = @{ Name1 = Value1 }
            //Hash2 = @{ Name2 = Value2; Name3 = Value3 }

            sb.Append(@"@{");
            foreach(var expectation in regKeyDetection) {
                sb.Append(@"@{'" + expectation.RegistryKey + @"' = '" + expectation.RegistryValue + @"'} = @{");
                sb.Append(String.Format(@"Value = '{0}';WOW6432Node = ${1}; Operator = '{2}'}};", expectation.RegistryData, expectation.IsWow6432Node, expectation.TestComparisonOperator.GetDescription()));
            }

            sb.Append(@"}");
            return sb.ToString();
        }

        /// <summary>
        /// Gets the name of the folder containing ConfigMgr detection method scripts.
        /// </summary>
        /// <param name="package">A <see cref="TordeNia.Package"/>.</param>
        /// <returns><see cref="System.String"/>.</returns>
        public static string GetConfigMgrDetectionScriptFolderName(TordeNia.Package package)
        {
            switch(true)
            {
                case bool _ when package?.IsWinGet == true:
                    return "Detection Method Scripts for External Apps";
                case bool _ when package?.UsesCustomPublishingPipeline == true:
                    return "Detection Method Scripts for Custom Apps";
                default:
                    return "Detection Method Scripts";
            }
        }

        /// <summary>
        /// Gets the detection script folder for an Intune target 
        /// </summary>
        /// <param name="packageType">Intune package target flavor.</param>
        /// <returns>Intune detection script folder name.</returns>
        public static string GetIntuneDetectionScriptFolderName(TordeNia.Package package, IntuneObjectType packageType)
        {
            if(package?.IsWinGet == true)
            {
                switch(packageType) {
                    case IntuneObjectType.STANDARD_UPDATE:
                    case IntuneObjectType.CUSTOM_UPDATE:
                        return "Detection Method Scripts for External Intune Updates";
                    default:
                        return "Detection Method Scripts for External Intune Apps";
                }
            }

            switch(packageType)
            {
                case IntuneObjectType.STANDARD:
                    return "Detection Method Scripts for Intune";
                case IntuneObjectType.CUSTOM_APP:
                    return "Detection Method Scripts for Custom Intune Apps";
                case IntuneObjectType.STANDARD_UPDATE:
                    return "Detection Method Scripts for Intune Updates";
                case IntuneObjectType.CUSTOM_UPDATE:
                    return "Detection Method Scripts for Custom Intune Updates";
                default:
                    return "Detection Method Scripts for Intune";
            }
        }


        /// <summary>
        /// Gets the log file used by Intune detection scripts for an Intune target 
        /// </summary>
        /// <param name="packageType">Intune package target flavor.</param>
        /// <returns>Intune detection script log file name.</returns>
        public static string GetIntuneDetectionScriptLogFileName(TordeNia.Package package, IntuneObjectType packageType)
        {
            if(package?.IsWinGet == true)
            {
                switch(packageType)
                {
                    case IntuneObjectType.STANDARD_UPDATE:
                    case IntuneObjectType.CUSTOM_UPDATE:
                        return "RallaTix-ExternalSoftwareUpdateDetectionScript.log";
                    default:
                        return "RallaTix-ExternalSoftwareDetectionScript.log";
                }
            }

            switch(packageType)
            {
                case IntuneObjectType.STANDARD:
                    return "RallaTix-SoftwareDetectionScript.log";
                case IntuneObjectType.CUSTOM_APP:
                    return "RallaTix-CustomSoftwareDetectionScript.log";
                case IntuneObjectType.STANDARD_UPDATE:
                    return "RallaTix-SoftwareUpdateDetectionScript.log";
                case IntuneObjectType.CUSTOM_UPDATE:
                    return "RallaTix-CustomSoftwareUpdateDetectionScript.log";
                default:
                    return "RallaTix-SoftwareDetectionScript.log";
            }
        }

        /// <summary>
        /// Stores the script in the provided directory path.
        /// </summary>
        /// <param name="scriptContent">Content of the script</param>
        /// <param name="appTitle">Application title</param>
        /// <param name="folderName">The specified DirectoryInfo</param>
        /// <param name="useSccmEncoding">Bool whether to use the Windows-1252 encoding that ConfigMgr requires to decode certain characters</param>
        public static FileInfo SaveDetectionScript(string scriptContent, string appTitle, string folderName, bool useSccmEncoding = false)
        {
            DirectoryInfo folder = new DirectoryInfo(Path.Combine(FileSystem.GetCurrentDirectory(), folderName));
            if(!folder.Exists) {
                folder.Create();
            }

            FileInfo monkey = new FileInfo(Path.Combine(folder.FullName, FileSystem.SanitizeFilename(appTitle) + ".ps1"));
            if(monkey.Exists) {
                monkey.Delete();
            }

            using(StreamWriter scriptEditor = new StreamWriter(monkey.FullName, false, useSccmEncoding ? Encoding.GetEncoding(1252) : utf8EncodingWithoutBom)) {
                scriptEditor.Write(scriptContent);
            }

            return monkey;
        }

        /// <summary>
        /// Determines if RallaTix should not time stamp our digital signatures.
        /// Bypass can be turned on to get around issue in certain 
        /// environments that utilize a proxy that has TLS inspection turned on.
        /// </summary>
        /// <returns></returns>
        public static bool IsBypassTimestampingRequested(VelverenLogger logger = null) {
            try {
                object disableTimestamping = GetRegistryData("DisableTimestamping");
                if(disableTimestamping != null && (int)disableTimestamping == 1) {
                    logger?.LogInformation("Disabling Timestamping as per registry setting.");
                    return true;
                }
            } catch(Exception exception) {
                logger?.LogException("while reading «DisableTimestamping» registry value", exception);
            }
            return false;
        }

        /// <summary>
        /// Retreives the non default backup location as determined by a registry configuration item.
        /// </summary>
        /// <returns></returns>
        public static string GetDetectionScriptBackupLocation(VelverenLogger logger = null) {
            try {
                object location = GetRegistryData("DetectionMethodScriptsAddtionalSavePath");
                if(location != null) {
                    string locationValue = location.ToString();
                    logger?.LogWarning("DetectionMethodScriptsAddtionalSavePath = " + locationValue);

                    return locationValue;
                }
            } catch(Exception exception) {
                logger?.LogException("while reading «DetectionMethodScriptsAddtionalSavePath» registry value", exception);
            }

            return string.Empty;
        }

        /// <summary>
        /// Retrieve specified value from the publishing service registry key
        /// </summary>
        public static object GetRegistryData(string valueName) {
            var local = Microsoft.Win32.Registry.LocalMachine;
            var subKey = local.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", false);
            return subKey.GetValue(valueName, null);
        }

        /// <summary>
        /// Replace tokens, if any, in Pre/Post scripts argument(s)
        /// </summary>
        /// <param name="package">Package</param>
        /// <param name="customActionArg">Custom actions</param>
        /// <param name="logger">Logger</param>
        internal static void ReplaceScriptArgumentTokens(TordeNia.Package package, CustomActionArguments customActionArg, VelverenLogger logger = null) {
            logger?.LogDebug("Replacing tokens, if any, in Pre/Post scripts argument-line");
            customActionArg.PreCommandArgument = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PreCommandArgument);
            customActionArg.PostCommandArgument = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PostCommandArgument);
            customActionArg.PreCommandArgumentUninstall = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PreCommandArgumentUninstall);
            customActionArg.PostCommandArgumentUninstall = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PostCommandArgumentUninstall);
            logger?.LogDebug("PreCommandArgument: " + customActionArg.PreCommandArgument);
            logger?.LogDebug("PostCommandArgument: " + customActionArg.PostCommandArgument);
        }

        /// <summary>
        /// Replace tokens, if any, in the specified string
        /// To be consumed by the ScriptRunner, combine to string Base64 encoding
        /// </summary>
        /// <param name="package">Package</param>
        /// <param name="tokenizedString">Tokenized string (if any token is found)</param>
        /// <returns></returns>
        public static string ReplaceScriptArgumentToken(TordeNia.Package package, string tokenizedString) {
            return ReplaceTokens(package, tokenizedString, true);
        }

        /// <summary>
        /// Replace tokens, if any, in the specified string
        /// </summary>
        /// <param name="package">Package</param>
        /// <param name="tokenizedString">Tokenized string (if any token is found)</param>
        /// <param name="useBase64Encoding">Whether to use Base64 encoding of the tokenized string's values</param>
        /// <returns></returns>
        internal static string ReplaceTokens(TordeNia.Package package, string tokenizedString, bool useBase64Encoding) {
            string processedString = tokenizedString;
            string vendorName = package.MatchingSearchPattern.Vendor;
            string productName = package.MatchingSearchPattern.Product;
            string versionNumber = package.Sdp.Title.ExtractReleaseNumber();

            // Replaces tokens with tokens values (or nothing, whatever)

            processedString = ReplaceToken(processedString, "%VendorName%", !useBase64Encoding ? (vendorName ?? string.Empty) : GetBase64String(vendorName));
            processedString = ReplaceToken(processedString, "%ProductName%", !useBase64Encoding ? (productName ?? string.Empty) : GetBase64String(productName));
            processedString = ReplaceToken(processedString, "%Version%", versionNumber);
            processedString = ReplaceToken(processedString, "%OriginalName%", !useBase64Encoding ? (package.Sdp.Title ?? string.Empty) : GetBase64String(package.Sdp.Title));
            processedString = ReplaceToken(processedString, "%PackageID%", package.Sdp.PackageId.ToString());

            return processedString;
        }

        /// <summary>
        /// Determines if the specified string has the %Version% token
        /// </summary>
        /// <param name="tokenizedString">String to evaluate</param>
        /// <returns></returns>
        internal static bool ContainsVersionToken(string tokenizedString) {
            return tokenizedString.Contains("%Version%", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Replace the specified token with its value within the tokenized string (out of the box, no regex special token mumbo jumbo)
        /// </summary>
        /// <param name="tokenizedString">Tokenized string</param>
        /// <param name="token">Token to find and replace in tokenized string</param>
        /// <param name="tokenValue">Token value</param>
        /// <returns></returns>
        private static string ReplaceToken(string tokenizedString, string token, string tokenValue) {
            for(var tokenPosition = tokenizedString.IndexOf(token, StringComparison.InvariantCultureIgnoreCase); tokenPosition != -1; tokenPosition = tokenizedString.IndexOf(token, StringComparison.InvariantCultureIgnoreCase))
                tokenizedString = tokenizedString.Substring(0, tokenPosition) + tokenValue + tokenizedString.Substring(tokenPosition + token.Length, tokenizedString.Length - tokenPosition - token.Length);
            return tokenizedString;
        }

        /// <summary>
        /// Get a base64 encoded string for the original string (UTF8)
        /// </summary>
        /// <param name="originalString">Original string</param>
        /// <returns></returns>
        private static string GetBase64String(string originalString) {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(originalString));
        }

        /// <summary>
        /// Gets install update information for the product's latest published update revision.
        /// </summary>
        /// <param name="productId">Unique identifier of the product whose install metadata should be retrieved.</param>
        /// <param name="velverenCatalogService">Service used to resolve the product's latest update.</param>
        /// <param name="velverenStorageService">Service used to retrieve install payload metadata and download URLs.</param>
        /// <param name="cancellationToken">Cancellation token for asynchronous operations.</param>
        /// <returns>Install update information for the product's latest completed update.</returns>
        /// <exception cref="AlroRex.OpenAPIs.Exceptions.ApiException">
        /// Thrown when the storage service rejects the install-file request.
        /// </exception>
        public static async Task<InstallUpdateInfo> GetInstallFileInfoAsync(Guid productId, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken) {
            var latestProductUpdate = await velverenCatalogService.GetLatestCompletedUpdateByProductIdAsync(productId.ToString(), cancellationToken);
            var result = await velverenStorageService.GetInstallUpdateInfoForRevisionAsync(latestProductUpdate.Update.Id, latestProductUpdate.RevisionId, cancellationToken);
            return result;
        }

        /// <summary>
        /// Resolves the source payload for a custom app, failing with a typed exception when the
        /// cloud catalog has no usable placement (a custom app can be published with no file ever staged).
        /// </summary>
        /// <param name="application">Package whose matching pattern identifies the custom app product.</param>
        /// <param name="velverenCatalogService">Service used to resolve the product's latest update.</param>
        /// <param name="velverenStorageService">Service used to retrieve install payload metadata.</param>
        /// <param name="cancellationToken">Cancellation token for asynchronous operations.</param>
        /// <param name="logger">Optional logger.</param>
        /// <exception cref="CustomAppContentMissingException">No downloadable source file is available for the custom app.</exception>
        private static InstallUpdateInfo ResolveCustomAppInstallFileInfo(TordeNia.Package application, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, VelverenLogger logger = null) {
            ProductUpdate latestUpdate = velverenCatalogService.GetLatestCompletedUpdateByProductIdAsync(application.MatchingSearchPattern.ProductId.Value.ToString(), cancellationToken).GetAwaiter().GetResult();
            if(latestUpdate?.Update == null) {
                throw NewContentMissingException(application, "The cloud catalog returned no completed update for this custom app.", null, logger);
            }
            if(latestUpdate.Update.RequireReupload?.Count > 0) {
                throw NewContentMissingException(application, "The cloud catalog reports this custom app's staged binary requires re-upload.", null, logger);
            }

            InstallUpdateInfo packageFileInfo;
            try {
                packageFileInfo = velverenStorageService.GetInstallUpdateInfoForRevisionAsync(latestUpdate.Update.Id, latestUpdate.RevisionId, cancellationToken).GetAwaiter().GetResult();
            } catch(global::AlroRex.OpenAPIs.Exceptions.ApiException ex) when(ex.StatusCode == 400 || ex.StatusCode == 404) {
                //No install payload exists for this revision. The server's detail is worth keeping as a debug breadcrumb.
                throw NewContentMissingException(application, ex.Response, ex, logger);
            }

            if(string.IsNullOrEmpty(packageFileInfo.InstallUrl) || packageFileInfo.UpdateFiles == null || packageFileInfo.UpdateFiles.Count == 0) {
                throw NewContentMissingException(application, "The cloud storage service returned no downloadable source file for this custom app.", null, logger);
            }

            return packageFileInfo;
        }

        /// <summary>
        /// Resolves the expected source digest for a custom app installer, raising the content-missing signal when the
        /// placement offers no single downloadable file.
        /// </summary>
        /// <param name="application">Package whose matching pattern identifies the custom app product.</param>
        /// <param name="packageFileInfo">Install update information of the resolved placement.</param>
        /// <param name="logger">Optional logger.</param>
        /// <exception cref="CustomAppContentMissingException">The placement yields no usable source digest.</exception>
        private static string ResolveCustomAppDigest(TordeNia.Package application, InstallUpdateInfo packageFileInfo, VelverenLogger logger = null) {
            try {
                return packageFileInfo.UpdateFiles.GetDownloadFileInfo().ScupDigest;
            } catch(InvalidOperationException ex) {
                throw NewContentMissingException(application, "The cloud storage service did not return exactly one downloadable source file for this custom app.", ex, logger);
            }
        }

        /// <summary>
        /// Builds the content-missing signal for a custom app, recording the server's detail as a debug breadcrumb.
        /// </summary>
        private static CustomAppContentMissingException NewContentMissingException(TordeNia.Package application, string serverDetail, System.Exception innerException, VelverenLogger logger = null) {
            if(!string.IsNullOrWhiteSpace(serverDetail)) {
                logger?.LogDebug($"AB#54210 custom app '{application?.MatchingSearchPattern?.Product}' (product {application?.MatchingSearchPattern?.ProductId}) content-missing server detail: {serverDetail}");
            }
            return new CustomAppContentMissingException(application.MatchingSearchPattern.Vendor, application.MatchingSearchPattern.Product, application.MatchingSearchPattern.ProductId, serverDetail, innerException);
        }

        /// <summary>
        /// Clears the custom app content pre-flight knowledge at the start of every staging run - a re-upload between
        /// runs must unblock the product on its own.
        /// </summary>
        public static void ResetCustomAppContentPreflight() {
            _customAppsWithMissingContent.Clear();
        }

        /// <summary>
        /// Pre-flight for content-staging runs: resolves every cloud-hosted custom app in the selected
        /// applications exactly once. Products without a current publishable placement are recorded and the typed
        /// exception returned. A failure to ask the service is deliberately not treated as missing content.
        /// </summary>
        public static IReadOnlyList<CustomAppContentMissingException> PreflightCustomAppContent(IEnumerable<TordeNia.Package> applications, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, VelverenLogger logger = null) {
            var result = new List<CustomAppContentMissingException>();
            if(applications == null) {
                return result;
            }

            var checkedProductIds = new HashSet<Guid>();
            foreach(TordeNia.Package application in applications) {
                if(cancellationToken.IsCancellationRequested) {
                    break;
                }
                if(application?.HasCloudHostedContent != true) {
                    continue;
                }
                Guid? productId = application.MatchingSearchPattern?.ProductId;
                if(productId == null || !checkedProductIds.Add(productId.Value)) {
                    continue;
                }
                try {
                    InstallUpdateInfo packageFileInfo = ResolveCustomAppInstallFileInfo(application, velverenCatalogService, velverenStorageService, cancellationToken, logger);
                    ResolveCustomAppDigest(application, packageFileInfo, logger);
                } catch(CustomAppContentMissingException ex) {
                    _customAppsWithMissingContent[productId.Value] = ex;
                    result.Add(ex);
                } catch(System.Exception) {
                    //Service-level failures keep the generic handling - only a known-missing placement short-circuits.
                }
            }
            return result;
        }

        /// <summary>
        /// Throws the recorded content-missing exception for a custom app when the pre-flight determined its product
        /// has no placement to stage from - rethrown as a fresh instance so the original stack trace stays intact.
        /// </summary>
        private static void ThrowIfContentKnownMissing(TordeNia.Package application) {
            Guid? productId = application.MatchingSearchPattern?.ProductId;
            if(productId == null || !_customAppsWithMissingContent.TryGetValue(productId.Value, out CustomAppContentMissingException recorded)) {
                return;
            }
            throw new CustomAppContentMissingException(recorded.Vendor, recorded.ProductName, recorded.ProductId, recorded.ServerDetail, recorded.InnerException);
        }

        /// <summary>
        /// Get the PayloadFile (PayloadFile()) object for the specified application.
        /// </summary>
        /// <param name="application">Target application</param>
        /// <param name="rootFolder">Source folder path</param>
        public static PayloadFile GetPayloadFile(ref TordeNia.Package application, string rootFolder, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken) {
            FileForInstallableItem originFile = application.Sdp.InstallableItems[0].OriginalSourceFile;
            string exptectedDigest;
            DigestAlgorithm expectedDigestAlgorithm = DigestAlgorithm.Sha1;
            Dictionary<string, string> additionalFiles = new Dictionary<string, string>();
            bool isZippedApp = application.Sdp.IsZippedContent();
            //for custom apps we need to make another service call and figure out the actual download link
            string zipFilename;

            if(application.HasCloudHostedContent) {
                //Skip the backend call entirely for a custom app already known to be content-missing.
                ThrowIfContentKnownMissing(application);

                InstallUpdateInfo packageFileInfo = ResolveCustomAppInstallFileInfo(application, velverenCatalogService, velverenStorageService, cancellationToken);

                application.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri = new Uri(packageFileInfo.InstallUrl);
                application.Sdp.InstallableItems[0].OriginalSourceFile.Digest = ResolveCustomAppDigest(application, packageFileInfo);
                isZippedApp = application.Sdp.IsZippedContent();

                exptectedDigest = application.Sdp.InstallableItems[0].OriginalSourceFile.Digest;
                if(isZippedApp) {
                    //For zipped custom apps, additionalFiles contains only secondary files
                    //(isPrimary=false), not every file listed in updateFiles.
                    foreach(UpdateFileInfo fileInfo in packageFileInfo.UpdateFiles.Where(uf => uf.Type != UpdateFileType.PRIMARY)) {
                        additionalFiles.Add(fileInfo.FileName, fileInfo.ScupDigest);
                    }
                }

            } else {
                exptectedDigest = originFile.Digest;
            }

            if(application.IsWinGet) {
                exptectedDigest = GetWinGetExpectedDigest(originFile, out expectedDigestAlgorithm);
            }

            zipFilename = isZippedApp ? application.Sdp.GetZipFile() : application.Sdp.GetMainFile();
            return new PayloadFile() {
                Title = application.Sdp.GetCleanTitle(),
                Source = originFile.OriginUri,
                DestinationFile = new FileInfo(Path.Combine(rootFolder, zipFilename)),
                ExpectedDigest = exptectedDigest,
                ExpectedDigestAlgorithm = expectedDigestAlgorithm,
                FileId = application.Sdp.PackageId,
                CacheFile = application.CacheDownload,
                AdditionalFiles = additionalFiles,
                AdditionalDownloadHeaders = application.MatchingSearchPattern.AdditionalDownloadHeaders,
                RandomByteCount = application.MatchingSearchPattern.RandomByteCount
            };
        }

        private static string GetWinGetExpectedDigest(FileForInstallableItem originFile, out DigestAlgorithm algorithm) {
            if(PayloadVerifier.IsVerifiableDigest(originFile?.Digest)) {
                algorithm = DigestAlgorithm.Sha1;
                return originFile.Digest;
            }

            if(PayloadVerifier.IsVerifiableDigest(originFile?.AdditionalDigest)) {
                algorithm = DigestAlgorithm.Sha256;
                return originFile.AdditionalDigest;
            }

            algorithm = DigestAlgorithm.Sha1;
            return "UNKNOWN";
        }

        /// <summary>
        /// Check that the downloaded payload still hashes to the digest expected for this product
        /// before it is packaged.
        /// </summary>
        /// <param name="payloadFile"><see cref="PayloadFile"/>.</param>
        /// <param name="notif"><see cref="Notification"/>.</param>
        /// <param name="logger"><see cref="VelverenLogger"/>.</param>
        /// <returns>
        /// <c>true</c> when the payload matches its expected digest, or when no digest is
        /// published for it.
        /// </returns>
        public static bool ValidatePayload(PayloadFile payloadFile, ref Notification notif, VelverenLogger logger = null) {
            try {
                if(string.IsNullOrEmpty(payloadFile.ExpectedDigest)) {
                    logger?.LogDebug("No catalog digest is published for " + payloadFile.Title + ", so the payload about to be packaged cannot be verified [" + payloadFile.DestinationFile.FullName + "]");
                    return true;
                }

                string mismatchExplanation;
                if(PayloadVerifier.MatchesCatalogDigest(payloadFile, payloadFile.DestinationFile.FullName, out mismatchExplanation)) {
                    logger?.LogDebug("Digest of the payload about to be packaged matches the digest in the catalog [" + payloadFile.DestinationFile.FullName + "]");
                    return true;
                }

                //Refuse to package it.
                string message = "Refusing to package " + payloadFile.Title + ": " + mismatchExplanation;
                logger?.LogError(message);
                notif.Cause = Causes.CORRUPTED_DOWNLOAD;
                notif.Status = PublishingResult.ERROR;
                notif.ErrorMessage = message;
                return false;
            } catch(Exception ex) {
                string message = "Unable to verify the payload of " + payloadFile.Title + " before packaging it: " + ex.Message;
                logger?.LogException("while verifying the payload of " + payloadFile.Title + " before packaging it", ex);
                notif.Cause = Causes.CORRUPTED_DOWNLOAD;
                notif.Status = PublishingResult.ERROR;
                notif.ErrorMessage = message;
                return false;
            }
        }

        /// <summary>
        /// Records in the SDP the SHA1 of an external (WinGet) payload whose SHA256 was verified but whose origin published no SHA1.
        /// A payload that already carries a verifiable digest is left alone.
        /// </summary>
        /// <param name="application">Package whose source file may need its digest recorded.</param>
        /// <param name="payloadFile">Payload which was staged for it.</param>
        /// <param name="logger">Velveren Logger reference.</param>
        public static void StampVerifiedSha1Digest(TordeNia.Package application, PayloadFile payloadFile, VelverenLogger logger = null) {
            try {
                if(application?.IsWinGet != true) {
                    return;
                }

                FileForInstallableItem originFile = application.Sdp?.InstallableItems?.FirstOrDefault()?.OriginalSourceFile;
                if(originFile == null) {
                    return;
                }

                //Already verifiable as written.
                if(PayloadVerifier.IsVerifiableDigest(originFile.Digest)) {
                    return;
                }

                //Only ever restates a SHA256 that was verified.
                if(payloadFile?.DestinationFile == null || payloadFile.ExpectedDigestAlgorithm != DigestAlgorithm.Sha256 || !PayloadVerifier.IsVerifiableDigest(payloadFile.ExpectedDigest)) {
                    logger?.LogDebug("No SHA256 was verified for " + payloadFile?.Title + ", so no SHA1 is recorded in its SDP.");
                    return;
                }

                //Over the file as it sits on disk, including any random bytes.
                originFile.Digest = PayloadVerifier.ComputeDigest(payloadFile.DestinationFile.FullName, payloadFile.RandomByteCount, DigestAlgorithm.Sha1);
                logger?.LogDebug("Recorded the SHA1 [" + originFile.Digest + "] of the verified external payload in the SDP for " + payloadFile.Title);
            } catch(Exception ex) {
                //Best effort.
                logger?.LogException("while recording the SHA1 of the verified external payload of " + payloadFile?.Title, ex);
            }
        }

        /// <summary>
        /// Perform some basic validation on a RallaTix zip file payload  
        /// </summary>
        /// <param name="cacheFolder">Folder the zip is extracted to</param>
        /// <param name="zipFile">Path of the zip file</param>
        /// <param name="installFileInfo">Payload file with the expected additional files</param>
        /// <param name="notif">Notification</param>
        /// <param name="logger">Logger reference</param>
        /// <param name="deleteZipFileAfterValidation">Optional parameter which when false will avoid deleting the zip file.</param>
        /// <returns>A bool indicating whether the validation succeeded.</returns>
        public static bool ValidateZip(DirectoryInfo cacheFolder, string zipFile, PayloadFile installFileInfo, ref Notification notif, VelverenLogger logger = null, bool deleteZipFileAfterValidation = true) {
            bool validationFailure = false;

            if(!cacheFolder.Exists) {
                cacheFolder.Create();
            }

            if(Path.GetExtension(zipFile).Equals(".zip", StringComparison.InvariantCultureIgnoreCase)) {
                try {
                    logger?.LogInformation("Zip file identified - will extract [" + zipFile + "] to [" + cacheFolder.FullName + "]");
                    ZipFile.ExtractToDirectory(zipFile, cacheFolder.FullName);

                    //Get all secondary files and ensure they are same in the extracted folder as expected using their compute payloadFile digest
                    string computedDownloadFileDigest = string.Empty;
                    foreach(KeyValuePair<string, string> kvp in installFileInfo.AdditionalFiles) {
                        bool fileValidationFailure = false;
                        string[] files = Directory.GetFiles(cacheFolder.FullName, kvp.Key, SearchOption.AllDirectories);
                        if(!files.Any()) {
                            logger?.LogError("A file is missing from zip [" + zipFile + "] [Expected: " + kvp.Key + "]");
                            notif.Cause = Causes.MISSING_FILE;
                            notif.Status = PublishingResult.ERROR;
                            notif.ErrorMessage = "A file is missing from zip [" + zipFile + "] [Expected: " + kvp.Key + "]";
                            validationFailure = true;
                            break;
                        }

                        //Now validate the hash of the file that we are looking for. e.g. there might be multiple files with a 
                        //similar name so some could pass and some could fail
                        foreach(var extractedFile in files) {
                            string computedExtractedHash = VelverenSecurity.GetDigest(extractedFile);
                            if(string.Compare(kvp.Value, computedExtractedHash, true) == 0) {
                                fileValidationFailure = true;
                                break;
                            }
                        }

                        //When we reach here we couldn't locate the file that we need, so the download process failed - most likely due to a server error
                        if(!fileValidationFailure) {
                            var explanation = "Unable to find a file with name [" + kvp.Key + "] and expected hash [" + kvp.Value + "] in the extracted zip [" + zipFile + "]";
                            logger?.LogError(explanation);
                            notif.Cause = Causes.CORRUPTED_DOWNLOAD;
                            notif.Status = PublishingResult.ERROR;
                            notif.ErrorMessage = explanation;
                            validationFailure = true;
                            break;
                        }
                    }
                } catch(Exception ex) {
                    logger?.LogException("while extracting a zip file for validation - " + zipFile, ex);
                    validationFailure = true;
                }
            } else {
                throw new ArgumentOutOfRangeException("zipFile");
            }

            if(validationFailure) {
                string failedFile = Path.Combine(Path.GetTempPath(), Path.GetFileName(zipFile));
                logger?.LogError("Extraction of the zip file [" + zipFile + "] failed. Moving the zip file to temp storage - " + failedFile);

                //Move the corrupted ZIP out of the way
                File.Copy(zipFile, failedFile, true);
            }

            if(deleteZipFileAfterValidation) {
                File.Delete(zipFile);
            }

            return !validationFailure;
        }

        /// <summary>
        /// Reset IfrUpdate flag for all relevant WSUS package
        /// </summary>
        internal static void ResetAllWsusProductFlags(ICoreSettingsService coreSettingsService, PelbeFen.Enums.PackageSource source) {
            var resetFlag = new ResetFlag(PelbeFen.Enums.ProductType.WSUS_UPDATE, source);
            coreSettingsService.ResetAllProductFlags(resetFlag);
        }

        /// <summary>
        /// Reset IfrUpdate flag for specific relevant WSUS package
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        /// <param name="wsusUpdate">Package</param>
        internal static void ResetWsusProductFlags(ICoreSettingsService coreSettingsService, TordeNia.Package wsusUpdate, PelbeFen.Enums.PackageSource source) {
            if(wsusUpdate.MatchingSearchPattern.ProductId.HasValue) {
                var resetFlag = new ResetFlag(wsusUpdate.MatchingSearchPattern.ProductId.Value, PelbeFen.Enums.ProductType.WSUS_UPDATE, source);
                coreSettingsService.ResetProductFlags(resetFlag);
            }
        }

        /// <summary>
        /// Reset IfrUpdate flag for all relevant ConfigMgr products
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        internal static void ResetAllConfigMgrProductFlags(ICoreSettingsService coreSettingsService, PelbeFen.Enums.PackageSource source) {
            var resetFlag = new ResetFlag(PelbeFen.Enums.ProductType.CONFIGMGR_UPDATE, source);
            coreSettingsService.ResetAllProductFlags(resetFlag);
        }

        /// <summary>
        /// Reset IfrUpdate flag for specific relevant ConfigMgr product
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        /// <param name="application">Package</param>
        internal static void ResetConfigMgrProductFlags(ICoreSettingsService coreSettingsService, TordeNia.Package application, PelbeFen.Enums.PackageSource source) {
            if(application.MatchingSearchPattern.ProductId.HasValue) {
                var resetFlag = new ResetFlag(application.MatchingSearchPattern.ProductId.Value, PelbeFen.Enums.ProductType.CONFIGMGR_UPDATE, source);
                coreSettingsService.ResetProductFlags(resetFlag);
            }
        }

        /// <summary>
        /// Reset Republish flag for a specific product
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        /// <param name="application">Target product</param>
        internal static void ResetConfigMgrRepublishProductFlag(ICoreSettingsService coreSettingsService, TordeNia.Package application, PelbeFen.Enums.PackageSource source) {
            if(application.MatchingSearchPattern.ProductId.HasValue) {
                var republishFlag = new RepublishFlag(application.MatchingSearchPattern.ProductId, PelbeFen.Enums.ProductType.CONFIGMGR_UPDATE, source, false);
                coreSettingsService.UpdateRepublishFlag(republishFlag);
            }
        }

        /// <summary>
        /// Reset Recreate Detection flag for a specific product
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        /// <param name="application">Target product</param>
        internal static void ResetConfigMgrRecreateDetectionFlag(ICoreSettingsService coreSettingsService, TordeNia.Package application, PelbeFen.Enums.PackageSource source) {
            if(application.MatchingSearchPattern.ProductId.HasValue) {
                var recreateDetectionFlag = new RecreateDetectionFlag(application.MatchingSearchPattern.ProductId, PelbeFen.Enums.ProductType.CONFIGMGR_UPDATE, source, false);
                coreSettingsService.UpdateRecreateDetectionFlag(recreateDetectionFlag);
            }
        }

        /// <summary>
        /// Reset product flag to force a full publishing to Intune on next Query pass
        /// </summary>
        /// <param name="coreSettingsService">Core setttings service</param>
        /// <param name="source">Source product</param>
        /// <param name="tenantId">Target tenantId</param>
        internal static void ResetAllIntuneAppProductFlags(ICoreSettingsService coreSettingsService, PelbeFen.Enums.PackageSource source, Guid tenantId) {
            var resetFlag = new ResetFlag(PelbeFen.Enums.ProductType.INTUNE_APP_UPDATE, source, tenantId);
            coreSettingsService.ResetAllProductFlags(resetFlag);
        }

        /// <summary>
        /// Reset product flag to force a full publishing to Intune on next Query pass
        /// </summary>
        /// <param name="coreSettingsService">Core setttings service</param>
        /// <param name="source">Source product</param>
        /// <param name="tenantId">Target tenantId</param>
        internal static void ResetAllIntuneUpdateProductFlags(ICoreSettingsService coreSettingsService, PelbeFen.Enums.PackageSource source, Guid tenantId) {
            var resetFlag = new ResetFlag(PelbeFen.Enums.ProductType.INTUNE_UPDATE_UPDATE, source, tenantId);
            coreSettingsService.ResetAllProductFlags(resetFlag);
        }

        /// <summary>
        /// Reset Republish flag for a specific product
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        /// <param name="intunePackage">Target product</param>
        /// <param name="tenantId">Target tenantId</param>
        internal static void ResetIntuneRepublishProductFlag(ICoreSettingsService coreSettingsService, TordeNia.Package intunePackage, IntuneObjectType source, Guid tenantId) {
            if(intunePackage.MatchingSearchPattern.ProductId.HasValue) {
                var republishFlag = new RepublishFlag(intunePackage.MatchingSearchPattern.ProductId, GetProductType(source), intunePackage.Source, false, false, false, tenantId);
                coreSettingsService.UpdateRepublishFlag(republishFlag);
            }
        }

        /// <summary>
        /// Reset Recreate Detection flag for a specific product in a specific tenant
        /// </summary>
        /// <param name="coreSettingsService">Running instance of <see cref="ICoreSettingsService"/></param>
        /// <param name="intunePackage">Target product</param>
        /// <param name="tenantId">Target tenant Id</param>
        internal static void ResetIntuneRecreateDetectionFlag(ICoreSettingsService coreSettingsService, TordeNia.Package intunePackage, IntuneObjectType source, Guid tenantId) {
            if(intunePackage.MatchingSearchPattern.ProductId.HasValue) {
                var recreateDetectionFlag = new RecreateDetectionFlag(intunePackage.MatchingSearchPattern.ProductId, GetProductType(source), intunePackage.Source, false, tenantId);
                coreSettingsService.UpdateRecreateDetectionFlag(recreateDetectionFlag);
            }
        }

        /// <summary>
        /// Get productType from an Intune object type 
        /// </summary>
        /// <param name="objectType">Target Intune object type</param>
        internal static ProductType GetProductType(IntuneObjectType objectType) {
            switch(objectType) {
                case IntuneObjectType.STANDARD:
                case IntuneObjectType.CUSTOM_APP:
                    return ProductType.INTUNE_APP_UPDATE; 
                case IntuneObjectType.STANDARD_UPDATE:
                case IntuneObjectType.CUSTOM_UPDATE:
                    return ProductType.INTUNE_UPDATE_UPDATE;
                default:
                    return ProductType.UNDETERMINED;
            }
        }
    }
}
