/*
 * Static helpers the publishing worker uses while it prepares packages. They choose and size
 * application icons, decide auto-enrollment and ConfigMgr delay, and raise delayed and paused
 * notifications. They also stage scripts, runner binaries and additional content into package
 * folders, and fill PowerShell detection-script templates. For cloud-hosted custom apps,
 * ResetCustomAppContentPreflight runs at the start of a run, PreflightCustomAppContent records
 * missing content in a shared static memo, and GetPayloadFile later rethrows a recorded problem
 * without another request. GetPayloadFile builds the PayloadFile whose digests ValidatePayload and
 * ValidateZip check, and StampVerifiedSha1Digest writes a computed digest back into the SDP; the
 * remaining helpers read service registry values, replace %Token% placeholders and reset
 * per-product flags through ICoreSettingsService.
 */
using AlroRex;
using AlroRex.Certificate;
using AlroRex.Cloud.Api.Storage;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using PelbeFen;
using static PelbeFen.Enums;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.Internet;
using NorviNor.My.Resources;
using Microsoft.UpdateServices.Administration;
using Microsoft.Win32;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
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
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;


namespace NorviNor
{
    public class SynchronizationHelper
    {
        /// <summary>
        /// Memo of cloud-hosted custom apps whose content was found missing, keyed by product id
        /// and shared by every caller in the process. PreflightCustomAppContent writes it,
        /// ThrowIfContentKnownMissing reads it and ResetCustomAppContentPreflight empties it; the
        /// concurrent dictionary allows these calls from different threads.
        /// </summary>
        private static readonly ConcurrentDictionary<Guid, AlroRex.Exceptions.CustomAppContentMissingException> _customAppsWithMissingContent =
            new ConcurrentDictionary<Guid, AlroRex.Exceptions.CustomAppContentMissingException>();
        /// <summary>
        /// Runner binaries that CopyScriptRunner copies into each package folder.
        /// IsReservedPackageFileName also builds its reserved names from this list, so adding an
        /// entry both ships the file and forbids that name plus .config or .local in staged
        /// content. The list is public and mutable, so a change at runtime affects both uses.
        /// </summary>
        public static readonly List<string> requiredFiles = new List<string> { "RallaTix-ScriptRunner.exe", "velveren.ScriptRunner.Shared.dll", "RallaTix-UINotification.exe", "RallaTix-PreventStart.exe", "VellaRix.dll" };

        /// <summary>
        /// UTF-8 encoding that emits no byte order mark. SignDetectionScript uses it for the
        /// encoded block and SaveDetectionScript for the saved file whenever code page 1252 is not
        /// requested.
        /// </summary>
        private static Encoding utf8EncodingWithoutBom { get; set; } = new UTF8Encoding(false);

        /// <summary>
        /// Result of DecideAutoEnrollment: add the candidate as a new pattern, turn an existing
        /// metadata-only pattern into a full one, or leave the existing pattern as it is.
        /// </summary>
        public enum AutoEnrollDecision
        {
            AddNew = 0,
            UpgradeExisting = 1,
            Skip = 2
        }

        /// <summary>
        /// Labels that ComposeDelayedProductMessage prints in parentheses; the global label is also
        /// printed when no delay resolution is passed.
        /// </summary>
        public const string PerProductOverrideDelaySource = "per-product override";
        public const string GlobalSettingDelaySource = "global setting";

        /// <summary>
        /// Immutable result of ResolveConfigMgrDelay: the delay in days, plus whether it came from
        /// a product's own SccmAppUpgradeDelay rather than the global fallback.
        /// </summary>
        public sealed class ConfigMgrDelayResolution
        {
            public ConfigMgrDelayResolution(int days, bool isPerProductOverride)
            {
                Days = days;
                IsPerProductOverride = isPerProductOverride;
            }

            public int Days
            {
                get;
            }

            public bool IsPerProductOverride
            {
                get;
            }

            /// <summary>
            /// Maps the flag to one of the two label constants, e.g. true gives the per-product
            /// override label.
            /// </summary>
            public string SourceDescription =>
                IsPerProductOverride ? PerProductOverrideDelaySource : GlobalSettingDelaySource;
        }

        /// <summary>
        /// Matches on ProductId only. Candidate null or without ProductId gives AddNew, and so does
        /// no saved pattern with that id. A match while enrolling as metadata only gives Skip, a
        /// match that is itself metadata only gives UpgradeExisting, and any other match gives
        /// Skip. existingMatch holds the found pattern whenever there is one, even for Skip, and
        /// null otherwise.
        /// </summary>
        public static SynchronizationHelper.AutoEnrollDecision DecideAutoEnrollment(
            List<SearchPattern> existingPatterns,
            SearchPattern candidate,
            bool enrollAsMetadataOnly,
            out SearchPattern existingMatch)
        {
            // Set first so every early return leaves the out value defined.
            existingMatch = null;
            if (candidate == null || !candidate.ProductId.HasValue)
            {
                return SynchronizationHelper.AutoEnrollDecision.AddNew;
            }

            if (existingPatterns != null)
            {
                // Null entries and entries without a ProductId are ignored; when several saved
                // patterns share the id, the first one wins.
                existingMatch = existingPatterns.FirstOrDefault(ua => ua != null && ua.ProductId.HasValue && ua.ProductId.Value == candidate.ProductId.Value);
            }

            if (existingMatch == null)
            {
                return SynchronizationHelper.AutoEnrollDecision.AddNew;
            }

            // A metadata-only candidate does not replace an existing pattern, whatever that
            // pattern's state.
            if (enrollAsMetadataOnly)
            {
                return SynchronizationHelper.AutoEnrollDecision.Skip;
            }

            if (existingMatch.MetaData)
            {
                return SynchronizationHelper.AutoEnrollDecision.UpgradeExisting;
            }

            return SynchronizationHelper.AutoEnrollDecision.Skip;
        }
        /// <summary>
        /// Returns what IntuneSynchronizationHelper.ResolveDescription resolves for the package; it
        /// adds no logic of its own.
        /// </summary>
        public static string GetDescriptionFromApp(Package app)
        {
            return IntuneSynchronizationHelper.ResolveDescription(app);
        }

        /// <summary>
        /// Reads only the first DisplayInfoCollection entry, which must exist. CustomLocalizedIcon
        /// wins and is flagged true as a custom file; otherwise IconURL is returned flagged false;
        /// with neither set the result is (false, null). GetAppIcon branches on the flag.
        /// </summary>
        public static (bool, string) GetIconToUse(Package app)
        {
            string customLocalizedIcon = null;
            bool useCustomIcon = false;
            if (!string.IsNullOrEmpty(app.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedIcon))
            {
                customLocalizedIcon = app.MatchingSearchPattern.DisplayInfoCollection[0].CustomLocalizedIcon;
                useCustomIcon = true;
            }

            // Only reached for IconURL when no custom value was found, because customLocalizedIcon
            // is still null then.
            if (customLocalizedIcon == null && !string.IsNullOrEmpty(app.MatchingSearchPattern.DisplayInfoCollection[0].IconURL))
            {
                customLocalizedIcon = app.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                useCustomIcon = false;
            }

            return (useCustomIcon, customLocalizedIcon);
        }

        /// <summary>
        /// True when the icon value is set but is not an absolute HTTP or HTTPS URL.
        /// </summary>
        public static bool IsCloudHostedIcon(string iconValue)
        {
            // Null, empty or whitespace means there is no icon, so nothing is cloud-hosted.
            if (string.IsNullOrWhiteSpace(iconValue)) return false;
            // A relative value such as icons/app.png fails absolute parsing and counts as
            // cloud-hosted. An absolute http or https address does not count. An absolute value
            // with any other scheme does count, including a rooted file path that parses with the
            // file scheme.
            if (!Uri.TryCreate(iconValue, UriKind.Absolute, out var uri)) return true;
            return uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps;
        }

        /// <param name="application">Package to resolve icon for</param>
        /// <param name="exeFolderPath">EXE folder path</param>
        /// <param name="tempFolder">Temp folder path</param>
        public static Bitmap GetAppIcon(Package application, string exeFolderPath, DisposableFolder tempFolder, IDownloader downloader, WebDownloadCollection webDomainList, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            // Picks one of three sources from GetIconToUse's result: a custom image file from the
            // additional content repository, a cloud-hosted icon from the storage service, or a
            // download of IconURL. If that yields no bitmap and the installable item is an EXE,
            // the main file's associated icon is used instead. Returns null when all routes fail.
            Bitmap bitmap = null;
            var (useCustomIcon, customLocalizedIcon) = GetIconToUse(application);
            if (useCustomIcon)
            {
                // The custom value is resolved through ContentPathResolver against the
                // repository's read root before the file is loaded.
                string resolvedCustomLocalizedIcon = ContentPathResolver.Resolve(ContentPathResolver.ResolveRootForRead(additionalContentRepository), customLocalizedIcon);
                bitmap = UseCustomIcon(resolvedCustomLocalizedIcon, logger);
            }
            else if (velverenStorageService != null && IsCloudHostedIcon(customLocalizedIcon))
            {
                // Blocks on the async storage call. When the storage service is null, a
                // cloud-hosted value falls to DownloadIcon instead.
                Bitmap iconImage = velverenStorageService.DownloadCustomAppIcon(customLocalizedIcon, cancellationToken)
                    .GetAwaiter().GetResult();

                if (iconImage != null)
                {
                    // Scaled so the longer side is 256 pixels, the same target DownloadIcon uses.
                    bitmap = SynchronizationHelper.ResizeIcon(iconImage, 256f);
                }
            }
            else
            {
                // Also reached with a null value when no icon is configured; parsing null fails
                // inside DownloadIcon's try, and the result is a null bitmap.
                bitmap = DownloadIcon(customLocalizedIcon, tempFolder, downloader, webDomainList, logger);
            }

            // The EXE fallback runs whenever the chosen route produced nothing, including a custom
            // file that failed to load or a failed download.
            if (bitmap == null && application.Sdp.GetInstallableItemType() == InstallableItemType.EXE)
            {
                bitmap = ExtractIconFromExe(exeFolderPath, application.Sdp.GetMainFile(), tempFolder, logger);
            }

            return bitmap;
        }

        /// <summary>
        /// Download icon and return bitmap
        /// </summary>
        /// <param name="iconUrl">Icon URL</param>
        /// <param name="tempFolder">Temp folder path</param>
        /// <returns></returns>
        private static Bitmap DownloadIcon(string iconUrl, DisposableFolder tempFolder, IDownloader downloader, WebDownloadCollection webDomainList, velveren.Logger.VelverenLogger logger = null)
        {
            // Downloads the icon into the temp folder, decodes it and scales its longer side to
            // 256 pixels, enlarging small images too. The outcome is recorded in webDomainList:
            // 200 on success, the server's status code for an HTTP error response, or 999 when a
            // WebException has no HTTP response. Other failures are only logged. Any failure
            // returns null.
            Bitmap bitmap = null;
            // Declared outside the try so the WebException handler can still record a status for
            // the address.
            Uri uri = null;
            try
            {
                uri = new Uri(iconUrl);
                // The last path segment becomes the local file name; a path ending in
                // /img/icon.png saves as icon.png.
                string filename = uri.Segments[uri.Segments.GetUpperBound(0)];
                string destinationFolder = Path.Combine(tempFolder.FullName, filename);

                downloader.DownloadFile(uri, destinationFolder);
                // The 200 is recorded before decoding, so an image that fails to decode still
                // leaves a success status for the address.
                webDomainList.UpdateHttpStatus(uri, (int)System.Net.HttpStatusCode.OK);

                // ResizeIcon draws into a new Bitmap, so the returned image does not depend on the
                // stream that this block closes.
                using (var sr = new StreamReader(destinationFolder))
                {
                    var iconImage = new Bitmap(sr.BaseStream);
                    bitmap = ResizeIcon(iconImage, 256);
                }
            }
            catch (WebException ex)
            {
                logger?.LogException("while downloading an icon", ex);
                if (uri != null)
                {
                    if (ex.Response != null && ex.Response is HttpWebResponse)
                    {
                        System.Net.HttpStatusCode responseStatusCode = ((HttpWebResponse)ex.Response).StatusCode;
                        webDomainList.UpdateHttpStatus(uri, (int)responseStatusCode);
                    }
                    else
                    {
                        webDomainList.UpdateHttpStatus(uri, 999);
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.LogException("while downloading an icon", ex);
            }

            return bitmap;
        }

        /// <summary>
        /// Extract icon from EXE and return bitmap
        /// </summary>
        /// <param name="folderName">EXE folder path</param>
        /// <param name="filename">EXE file name (case sensitive)</param>
        /// <returns>Bitmap</returns>
        private static Bitmap ExtractIconFromExe(string folderName, string filename, DisposableFolder tempFolder, velveren.Logger.VelverenLogger logger = null)
        {
            // Copies the EXE from folderName into the temp folder and takes the icon Windows
            // associates with that copy, scaled so its longer side is 128 pixels. Any failure is
            // logged and gives null. That includes a copy onto an existing file of the same name,
            // since CopyTo without overwrite throws.
            Bitmap bitmap = null;
            string exePath = Path.Combine(tempFolder.FullName, filename);
            try
            {
                var exeFile = new FileInfo(Path.Combine(folderName, filename));
                exeFile.CopyTo(exePath);
                bitmap = SynchronizationHelper.ResizeIcon(Icon.ExtractAssociatedIcon(exePath).ToBitmap(), 128f);
            }
            catch (Exception ex)
            {
                logger?.LogException("while extracting an icon from en EXE", ex);
            }

            return bitmap;
        }

        /// <summary>
        /// Loads a custom icon from a given file
        /// </summary>
        /// <param name="filename">Filename of PNG/JPG file</param>
        /// <returns>Bitmap</returns>
        private static Bitmap UseCustomIcon(string filename, velveren.Logger.VelverenLogger logger = null)
        {
            // Caps the longer side of a local image: above 256 pixels it becomes 256, above 128 it
            // becomes 128, otherwise the image is returned unscaled. Examples: 300x200 gives
            // factor 300/256 = 1.171875 and 256x171; 200x100 gives 128x64; 100x50 is returned as
            // is. A missing or unreadable file is logged and gives null.
            try
            {
                Bitmap bitmap = new Bitmap(filename);
                switch (Math.Max(bitmap.Width, bitmap.Height))
                {
                    case var value when value > 256:
                        return SynchronizationHelper.ResizeIcon(bitmap, 256f);
                    case var value when value > 128:
                        return SynchronizationHelper.ResizeIcon(bitmap, 128f);
                    default:
                        return bitmap;
                }
            }
            catch (Exception ex)
            {
                logger?.LogException("while loading custom icon", ex);
            }

            return null;
        }

        /// <summary>
        /// Scales proportionally so the longer side equals size, rounding each side. 512x256 at 256
        /// gives factor 2 and 256x128. Smaller images are enlarged: 64x64 at 256 gives factor 0.25
        /// and 256x256. The input bitmap is not changed; a new one is returned.
        /// </summary>
        private static Bitmap ResizeIcon(Bitmap image, float size)
        {
            float resizeFactor = Math.Max(image.Width, image.Height) / size;
            return new Bitmap(image, new Size((int)Math.Round(image.Width / resizeFactor), (int)Math.Round(image.Height / resizeFactor)));
        }

        /// <summary>
        /// Extract icon bytes from a file
        /// </summary>
        /// <param name="application">Application</param>
        /// <param name="exeFolderPath">EXE folder path</param>
        /// <param name="tempFolder">Path to temp folder</param>
        /// <param name="downloader">A download instance to use to download the icon if applicable</param>
        /// <param name="webDomainList">The list of accessible web domains used for the application tab and the self update</param>
        /// <returns></returns>
        public static byte[] GetIconBytes(Package application, string exeFolderPath, DisposableFolder tempFolder, IDownloader downloader, WebDownloadCollection webDomainList, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            // Converts GetAppIcon's bitmap to PNG bytes by saving it to a DisposableFile and
            // reading that file back. Returns null when no icon was found, or after logging when
            // any step throws.
            try
            {
                Bitmap iconImage = GetAppIcon(application, exeFolderPath, tempFolder, downloader, webDomainList, velverenStorageService, cancellationToken, additionalContentRepository, logger);
                if (iconImage != null)
                {
                    using (var iconFile = new DisposableFile())
                    {
                        iconImage.Save(iconFile.FullName, ImageFormat.Png);
                        return File.ReadAllBytes(iconFile.FullName);
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.LogException(Resources.Err_DownloadingIcon, ex);
            }

            return null;
        }

        /// <summary>
        /// Calculates the date the product should be resumed based on product's delay flag and cache created date
        /// </summary>
        /// <param name="cacheFolderCreationTime">Create time of the cache folder</param>
        /// <param name="effectiveDelayDays">Effective ConfigMgr app-update delay in days (per-product override or global fallback).</param>
        /// <returns></returns>
        public static DateTime ComputeResumeDate(DateTime cacheFolderCreationTime, int effectiveDelayDays)
        {
            // Adds the delay to the cache folder's creation time and keeps the time of day.
            // Creation time T with a delay of 7 gives T plus seven days; a delay of 0 returns T.
            return cacheFolderCreationTime.AddDays(effectiveDelayDays);
        }

        /// <summary>
        /// Resolves the effective ConfigMgr app-update delay for a cached pattern against a per-product
        /// override collection. Only entries with matching VendorId + ProductId participate in the
        /// per-product override lookup.
        /// </summary>
        /// <param name="cachedPattern">Pattern that identifies the product.</param>
        /// <param name="enabledProducts">Per-product candidates. May be empty or null.</param>
        /// <param name="globalDelay">Global fallback.</param>
        /// <returns>
        /// A resolution record with the effective delay (days) and whether it came from a per-product
        /// override (<see cref="ConfigMgrDelayResolution.IsPerProductOverride"/>).
        /// </returns>
        public static ConfigMgrDelayResolution ResolveConfigMgrDelay(SearchPattern cachedPattern, IEnumerable<SearchPattern> enabledProducts, int globalDelay)
        {
            // Precedence: an enabledProducts entry with the same VendorId and ProductId decides
            // first, giving its own delay or, if it has none, the global value. The cached
            // pattern's own delay is used only when no entry matches or the lookup is skipped.
            // After that comes the global value. With global 3: a matching entry with 5 gives (5,
            // override); a matching entry without a delay gives (3, global) even if the cached
            // pattern says 10; no match and cached 10 gives (10, override).
            if (cachedPattern != null && cachedPattern.VendorId != null && enabledProducts != null)
            {
                // Runs only with a non-null VendorId. ProductId is compared as a nullable value,
                // so two patterns of the same vendor that both lack a ProductId also match.
                var match = enabledProducts.FirstOrDefault(product =>
                    product.VendorId == cachedPattern.VendorId && product.ProductId == cachedPattern.ProductId);
                if (match != null)
                {
                    // A matching entry without its own delay returns the global value here, so the
                    // cached pattern's delay below is not consulted.
                    return match.SccmAppUpgradeDelay.HasValue
                        ? new ConfigMgrDelayResolution(match.SccmAppUpgradeDelay.Value, isPerProductOverride: true)
                        : new ConfigMgrDelayResolution(globalDelay, isPerProductOverride: false);
                }
            }

            // Also reached when the cached pattern has no VendorId or no candidate list was given;
            // a delay stored on the cached pattern still counts as a per-product override.
            if (cachedPattern != null && cachedPattern.SccmAppUpgradeDelay.HasValue)
            {
                return new ConfigMgrDelayResolution(cachedPattern.SccmAppUpgradeDelay.Value, isPerProductOverride: true);
            }

            return new ConfigMgrDelayResolution(globalDelay, isPerProductOverride: false);
        }

        /// <summary>
        /// Chooses the per-product candidate list that matches the cached pattern's <see cref="PackageSource"/>,
        /// then forwards to <see cref="ResolveConfigMgrDelay(SearchPattern,IEnumerable{SearchPattern},int)"/>.
        /// </summary>
        public static ConfigMgrDelayResolution ResolveConfigMgrDelay(SearchPattern cachedPattern, PackageSource packageSource, IEnumerable<SearchPattern> velverenApplications, IEnumerable<SearchPattern> customApplications, IEnumerable<SearchPattern> winGetApplications, int globalDelay)
        {
            // Customer reads the custom list and WinGet the WinGet list. Every other source value
            // uses the remaining list.
            var candidates = packageSource switch
            {
                PackageSource.Customer => customApplications,
                PackageSource.WinGet => winGetApplications,
                _ => velverenApplications
            };
            return ResolveConfigMgrDelay(cachedPattern, candidates, globalDelay);
        }

        /// <summary>Resolves the effective ConfigMgr app-update delay in days.</summary>
        public static int ResolveEffectiveConfigMgrDelay(SearchPattern cachedPattern, IEnumerable<SearchPattern> enabledProducts, int globalDelay)
        {
            // For callers that need only the day count and not its source.
            return ResolveConfigMgrDelay(cachedPattern, enabledProducts, globalDelay).Days;
        }

        /// <summary>
        /// Build the exact warning text emitted when a product is delayed.
        /// Pure string composition; does not touch cache, cloud, or publishing.
        /// </summary>
        public static string ComposeDelayedProductMessage(string productName, ConfigMgrDelayResolution delay, DateTime? resumeDate, bool alreadyCached)
        {
            // The resume date is printed in round-trip "o" format with an offset; DateTimeOffset
            // uses the local offset for Local or Unspecified values and zero for Utc values.
            // Without a date the text reads "an undetermined date". A null delay prints 0 day(s)
            // with the global-setting label. A (5, override) delay with no date gives "...is
            // delayed by 5 day(s) (per-product override). Processing will resume after: an
            // undetermined date.", followed by the cache sentence.
            string delayText = resumeDate.HasValue ? new DateTimeOffset(resumeDate.Value).ToString("o", CultureInfo.InvariantCulture) : "an undetermined date";
            // Each cache sentence starts with a space because it follows the period that closes
            // the resume clause.
            string cacheText = alreadyCached ? " The content is already cached for later publishing." : " Caching content for later publishing.";
            return $"The updating of the ConfigMgr application for {productName} " +
                   $"is delayed by {delay?.Days ?? 0} day(s) " +
                   $"({delay?.SourceDescription ?? GlobalSettingDelaySource}). Processing will resume after: {delayText}.{cacheText}";
        }

        /// <summary>Logs the delayed-product message.</summary>
        public static void LogDelayedProduct(string productName, ConfigMgrDelayResolution delay, DateTime? resumeDate, bool alreadyCached, velveren.Logger.VelverenLogger logger = null)
        {
            // Without a logger nothing happens; the composed message is written at information
            // level with no exception.
            if (logger != null)
            {
                logger.LogInformation(
                    ComposeDelayedProductMessage(productName, delay, resumeDate, alreadyCached),
                    (Exception)null);
            }
        }

        /// <summary>
        /// Notify for delayed product and cache it
        /// </summary>
        public static Notification NotifyDelayedProduct(Package product, Notificator notifier, DateTime? resumeDate, ConfigMgrDelayResolution delay, bool alreadyCached, velveren.Logger.VelverenLogger logger = null)
        {
            // Public form that also logs the delay and its source through LogDelayedProduct before
            // notifying.
            return NotifyDelayedProduct(product, notifier, resumeDate, delay, alreadyCached, logConfigMgrDelay: true, logger);
        }

        /// <summary>
        /// Notify for delayed product without logging the ConfigMgr delay source.
        /// </summary>
        public static Notification NotifyDelayedProduct(Package product, Notificator notifier, DateTime? resumeDate, velveren.Logger.VelverenLogger logger = null)
        {
            // For callers without a delay resolution: it passes a null delay and alreadyCached
            // true, and turns the delay log off, so only the warnings and the notification remain.
            return NotifyDelayedProduct(product, notifier, resumeDate, delay: null, alreadyCached: true, logConfigMgrDelay: false, logger);
        }

        /// <summary>
        /// Creates at most one PackageDelayed warning per SDP title; if one already exists, nothing
        /// is logged or added and the result is null. Otherwise the delay message is logged when
        /// requested. A notification is built and added only when resumeDate has a value; without a
        /// date the method may still log but returns null.
        /// </summary>
        private static Notification NotifyDelayedProduct(Package product, Notificator notifier, DateTime? resumeDate, ConfigMgrDelayResolution delay, bool alreadyCached, bool logConfigMgrDelay, velveren.Logger.VelverenLogger logger)
        {
            if (!notifier.WarningNotificationExists(TaskKind.PackageDelayed, product.Sdp.Title))
            {
                if (logConfigMgrDelay)
                {
                    LogDelayedProduct(product.MatchingSearchPattern.Product, delay, resumeDate, alreadyCached, logger);
                }

                if (resumeDate.HasValue)
                {
                    logger?.LogWarning("Product is delayed: " + product.MatchingSearchPattern.Product);
                    logger?.LogWarning("Processing will resume after: " + new DateTimeOffset(resumeDate.Value).ToString("o", CultureInfo.InvariantCulture));

                    // Severity and classification are stored through ToString, and Version is
                    // whatever ExtractReleaseNumber yields from the SDP title.
                    Notification newNotif = new Notification(TaskKind.PackageDelayed)
                    {
                        Cause = Enums.Causes.Delayed,
                        Product = product.MatchingSearchPattern.Product,
                        Title = product.Sdp.Title,
                        Severity = product.Sdp.SecurityRating.ToString(),
                        Classification = product.Sdp.PackageUpdateClassification.ToString(),
                        Vendor = product.MatchingSearchPattern.Vendor,
                        ResumeDate = resumeDate.Value,
                        Status = PublishingResult.Warning,
                        Version = product.Sdp.Title.ExtractReleaseNumber()
                    };
                    // The count check lets a pattern with no display info still get a
                    // notification, just without an icon.
                    if (product.MatchingSearchPattern.DisplayInfoCollection.Count > 0)
                    {
                        if (!string.IsNullOrEmpty(product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL))
                        {
                            newNotif.IconUrl = product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                        }
                    }
                    notifier.AddNotification(newNotif);
                    return newNotif;
                }
            }
            return null;
        }

        /// <summary>
        /// Notify for paused product
        /// </summary>
        public static void NotifyPausedProduct(Package product, PauseFlag pauseFlag, Notificator notifier, TaskKind taskKind, velveren.Logger.VelverenLogger logger = null)
        {
            // Non-tenant form: it passes an empty tenant name and Guid.Empty, and those only reach
            // Intune paused notifications.
            NotifyPausedProduct(product, pauseFlag, notifier, string.Empty, Guid.Empty, taskKind, logger);
        }

        /// <summary>
        /// Notify for paused product with Intune for MAM tenant info
        /// </summary>
        public static void NotifyPausedProduct(Package product, PauseFlag pauseFlag, Notificator notifier, string tenantFriendlyName, Guid tenantId, TaskKind taskKind, velveren.Logger.VelverenLogger logger = null)
        {
            // Deduplicates on task kind and SDP title, so one title can be warned about once per
            // kind. PauseTimestamp must have a value, because .Value is read both for the log line
            // and for ResumeDate.
            if (!notifier.WarningNotificationExists(taskKind, product.Sdp.Title))
            {
                logger?.LogWarning("Product has been paused: " + product.MatchingSearchPattern.Product);
                logger?.LogWarning("Processing will resume after: " + pauseFlag.PauseTimestamp.Value.ToShortDateString());

                Notification newNotif = new Notification(taskKind)
                {
                    Cause = Enums.Causes.Paused,
                    Product = product.MatchingSearchPattern.Product,
                    Title = product.Sdp.Title,
                    Severity = product.Sdp.SecurityRating.ToString(),
                    Classification = product.Sdp.PackageUpdateClassification.ToString(),
                    Vendor = product.MatchingSearchPattern.Vendor,
                    ResumeDate = pauseFlag.PauseTimestamp.Value,
                    Status = PublishingResult.Warning
                };
                if (product.MatchingSearchPattern.DisplayInfoCollection.Count > 0)
                {
                    if (!string.IsNullOrEmpty(product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL))
                    {
                        newNotif.IconUrl = product.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
                    }
                }
                // The tenant fields are set only for the two Intune paused kinds; other kinds keep
                // the Notification defaults.
                if (taskKind == TaskKind.IntuneAppPaused || taskKind == TaskKind.IntuneUpdatePaused)
                {
                    newNotif.TenantFriendlyName = tenantFriendlyName;
                    newNotif.TenantId = tenantId;
                }
                notifier.AddNotification(newNotif);
            }
        }

        /// <summary>
        /// Copy the Script running executable files to the provided folder
        /// </summary>
        /// <param name="targetFolderPath">The destination directory</param>
        public static void CopyScriptRunner(string targetFolderPath, string tenantId = "", velveren.Logger.VelverenLogger logger = null)
        {
            // Copies every requiredFiles entry from FileSystem.GetCurrentDirectory into the target
            // folder, overwriting, and then one localization file renamed to
            // NotificationLocalization.xml. A non-blank tenantId selects "<tenantId>.xml" from the
            // "Notification Localizations" folder, otherwise GlobalSettings.xml is used. A missing
            // required file throws from CopyTo; a missing localization file is only logged.
            logger?.LogInformation("Copying ScriptRunner");
            var sourceFolderPath = FileSystem.GetCurrentDirectory();
            foreach (var sourceFilename in requiredFiles)
            {
                CopyRequiredFile(sourceFilename, sourceFolderPath, targetFolderPath);
            }

            var sourceNotificationLocalizationFile = new FileInfo(Path.Combine(sourceFolderPath, "Notification Localizations", !string.IsNullOrWhiteSpace(tenantId) ? $"{tenantId}.xml" : "GlobalSettings.xml"));
            logger?.LogDebug("Searching for " + sourceNotificationLocalizationFile.FullName);
            if (sourceNotificationLocalizationFile.Exists)
            {
                string destinationFileName = Path.Combine(targetFolderPath, "NotificationLocalization.xml");
                // Overwrite lets a later call replace the localization copied by an earlier one.
                sourceNotificationLocalizationFile.CopyTo(destinationFileName, overwrite: true);
            }
            else
            {
                logger?.LogDebug($"{sourceNotificationLocalizationFile} cannot be found. This is expected if Default settings for Manage Conflicting Processes are not configured.");
            }
        }

        /// <summary>
        /// Keeps the source's file name at the destination and overwrites any previous copy.
        /// </summary>
        private static void CopyRequiredFile(string sourceFilename, string sourceFolderPath, string targetFolderPath)
        {
            var sourceFile = new FileInfo(Path.Combine(sourceFolderPath, sourceFilename));
            var destinationFileName = Path.Combine(targetFolderPath, sourceFile.Name);
            sourceFile.CopyTo(destinationFileName, overwrite: true);
        }

        /// <summary>
        /// Copies the Script running files to the provided folder
        /// </summary>
        /// <param name="pattern">The search pattern</param>
        /// <param name="destinationFolder">The destination directory</param>
        /// <param name="certThumbprint">The thumbprint of the certificate to sign files with</param>
        public static void CopyScriptFiles(SearchPattern pattern, string destinationFolder, string certThumbprint, string storeName, string timestampServerUrl, bool enforceTimestamping, string tempFolderLocation, bool signDetectionSCripts, IDownloader Downloader, AlroRex.ICertificateValidationManager certificateValidator, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            // Stages a pattern's scripts in a fixed order. First come the four local install and
            // uninstall pre/post scripts, resolved from the additional content repository. Next
            // come the recommended cloud pre and post scripts when accepted, and last the required
            // cloud scripts whenever a path is set. Local scripts are copied only when no file of
            // that name exists, so an older copy is kept. A cloud script whose signature
            // certificateValidator rejects throws and stops the remaining steps.
            string destinationFileName = string.Empty;
            var contentRoot = AlroRex.Services.ContentPathResolver.ResolveRootForRead(additionalContentRepository);
            var resolvedPreCommand = AlroRex.Services.ContentPathResolver.Resolve(contentRoot, pattern.PreCommand);
            // An empty resolved path skips this script; the same check repeats for each of the
            // four local scripts.
            if (!string.IsNullOrEmpty(resolvedPreCommand))
            {
                // Only the leaf name is kept, so two scripts with the same name from different
                // folders map to one destination, and the second is reported as already present.
                destinationFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPreCommand).Name);
                if (!File.Exists(destinationFileName))
                {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PreCommand] " + resolvedPreCommand);
                    File.Copy(resolvedPreCommand, destinationFileName);
                }
                else
                {
                    logger?.LogDebug(destinationFileName + " is already in the folder.");
                }
            }

            var resolvedPreCommandUninstall = AlroRex.Services.ContentPathResolver.Resolve(contentRoot, pattern.PreCommandUninstall);
            if (!string.IsNullOrEmpty(resolvedPreCommandUninstall))
            {
                destinationFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPreCommandUninstall).Name);
                if (!File.Exists(destinationFileName))
                {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PreCommandUninstall] " + resolvedPreCommandUninstall);
                    File.Copy(resolvedPreCommandUninstall, destinationFileName);
                }
                else
                {
                    logger?.LogDebug(destinationFileName + " is already in the folder.");
                }
            }

            var resolvedPostCommand = AlroRex.Services.ContentPathResolver.Resolve(contentRoot, pattern.PostCommand);
            if (!string.IsNullOrEmpty(resolvedPostCommand))
            {
                destinationFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPostCommand).Name);
                if (!File.Exists(destinationFileName))
                {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PostCommand] " + resolvedPostCommand);
                    File.Copy(resolvedPostCommand, destinationFileName);
                }
                else
                {
                    logger?.LogDebug(destinationFileName + " is already in the folder.");
                }
            }

            var resolvedPostCommandUninstall = AlroRex.Services.ContentPathResolver.Resolve(contentRoot, pattern.PostCommandUninstall);
            if (!string.IsNullOrEmpty(resolvedPostCommandUninstall))
            {
                destinationFileName = Path.Combine(destinationFolder, new FileInfo(resolvedPostCommandUninstall).Name);
                if (!File.Exists(destinationFileName))
                {
                    logger?.LogInformation(Resources.Info_CopyingScript + " [PostCommandUninstall] " + resolvedPostCommandUninstall);
                    File.Copy(resolvedPostCommandUninstall, destinationFileName);
                }
                else
                {
                    logger?.LogDebug(destinationFileName + " is already in the folder.");
                }
            }

            // Recommended scripts need both the accepted flag and a path; the required scripts
            // below need only a path.
            if (pattern.IsRecommendedPreScriptAccepted && !string.IsNullOrEmpty(pattern.RecommendedPreScriptPath))
            {
                logger?.LogInformation(Resources.Info_CopyingRecommendedPrescript + " " + pattern.RecommendedPreScriptPath);
                DownloadCloudScript(pattern.RecommendedPreScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }

            if (pattern.IsRecommendedPostScriptAccepted && !string.IsNullOrEmpty(pattern.RecommendedPostScriptPath))
            {
                logger?.LogInformation(Resources.Info_CopyingRecommendedPostscript + " " + pattern.RecommendedPostScriptPath);
                DownloadCloudScript(pattern.RecommendedPostScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }

            if (!string.IsNullOrEmpty(pattern.RequiredPreScriptPath))
            {
                logger?.LogInformation(Resources.Info_CopyingRequiredPrescript + " " + pattern.RequiredPreScriptPath);
                DownloadCloudScript(pattern.RequiredPreScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }

            if (!string.IsNullOrEmpty(pattern.RequiredPostScriptPath))
            {
                logger?.LogInformation(Resources.Info_CopyingRequiredPostscript + " " + pattern.RequiredPostScriptPath);
                DownloadCloudScript(pattern.RequiredPostScriptPath, destinationFolder, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, Downloader, certificateValidator, logger);
            }
        }

        /// <summary>
        /// Downloads a script URL into a throwaway temp folder, checks its signature and copies it
        /// to destinationFolder under the URL's last segment name. A file already at the
        /// destination is kept and nothing is downloaded. When signing is on and both a thumbprint
        /// and a store name are given, the original signature block is removed and the script is
        /// signed again. A rejected signature logs a warning and throws InvalidOperationException
        /// before any copy.
        /// </summary>
        private static void DownloadCloudScript(string scriptPath, string destinationFolder, string certThumbprint, string storeName, string timestampServerUrl, bool enforceTimestamping, string tempFolderLocation, bool signDetectionScripts, IDownloader downloader, AlroRex.ICertificateValidationManager certificateValidator, velveren.Logger.VelverenLogger logger = null)
        {
            var scriptUri = new Uri(scriptPath);
            using (var tempFolder = new DisposableFolder(tempFolderLocation))
            {
                var filename = scriptUri.Segments[scriptUri.Segments.GetUpperBound(0)];
                var temporaryPath = Path.Combine(tempFolder.FullName, filename);
                var destinationFile = new FileInfo(Path.Combine(destinationFolder, filename));
                if (!destinationFile.Exists)
                {
                    var installFileInfo = new PayloadFile()
                    {
                        CacheFile = false,
                        DestinationFile = new FileInfo(temporaryPath),
                        ExpectedDigest = string.Empty,
                        FileId = Guid.NewGuid(),
                        Source = scriptUri,
                        Title = filename
                    };

                    // The signature check runs on the file as downloaded, before any stripping, so
                    // re-signing only starts from a file that passed validation.
                    downloader.DownloadFile(scriptUri, temporaryPath);
                    if (certificateValidator.ValidateFileSignature(temporaryPath))
                    {
                        logger?.LogDebug(filename + " is signed by RallaTix");
                        if (signDetectionScripts)
                        {
                            logger?.LogDebug("Checking if a certificate was provided for resigning");
                            if (!string.IsNullOrEmpty(certThumbprint) && !string.IsNullOrEmpty(storeName))
                            {
                                logger?.LogDebug("Certificate provided, removing the original signature and signing the script");
                                logger?.LogDebug("Removing digital signature");
                                // Stripping must come before signing. RemoveDigitalSignature cuts
                                // from the last signature marker onward, so doing it afterwards
                                // would remove the new block. SignDetectionScript's returned text
                                // is not used here; only what it does to the file at temporaryPath
                                // reaches the copy.
                                RemoveDigitalSignature(temporaryPath);
                                logger?.LogDebug("Signing the script");
                                SignDetectionScript(temporaryPath, certThumbprint, storeName, timestampServerUrl, enforceTimestamping, useSccmEncoding: false);
                            }
                            else
                            {
                                logger?.LogDebug("No certificate provided, leaving the original signature");
                            }
                        }
                        else
                        {
                            logger?.LogDebug("Code signing disabled in Intune options, leaving the original signature");
                        }
                        logger?.LogDebug("Copying file into the final destination");
                        File.Copy(temporaryPath, destinationFile.FullName);
                    }
                    else
                    {
                        logger?.LogWarning(Resources.Warning_FileNotTrusted);
                        throw new InvalidOperationException($"{Resources.Warning_FileNotTrusted} - [Source: {scriptUri}]");
                    }
                }
                else
                {
                    logger?.LogDebug(destinationFile.Name + " is already in the folder.");
                }
            }
        }

        /// <summary>
        /// Strips a PowerShell signature block by keeping only the text before the last "# SIG #
        /// Begin signature block" marker; a file without the marker is left untouched. The trimmed
        /// text goes to a DisposableFile in the same directory, the original is deleted, and the
        /// temp file is moved into its place.
        /// </summary>
        private static void RemoveDigitalSignature(string filePath)
        {
            FileInfo finalDestinationFile = new FileInfo(filePath);
            string fileContent = string.Empty;

            using (var input = new StreamReader(filePath))
            {
                fileContent = input.ReadToEnd();
            }

            // LastIndexOf targets the final block, so an earlier occurrence of the marker text in
            // the script body is kept.
            var indexOfSignature = fileContent.LastIndexOf("# SIG # Begin signature block");
            if (indexOfSignature != -1)
            {
                // Creating the temp file in the target's own directory keeps the final File.Move
                // within one folder.
                using (var tempFile = new DisposableFile(finalDestinationFile.DirectoryName))
                {
                    using (var output = new StreamWriter(tempFile.FullName))
                    {
                        // StreamWriter writes UTF-8 without a byte order mark by default, whatever
                        // encoding the original file had.
                        output.Write(fileContent.Substring(0, indexOfSignature));
                    }

                    finalDestinationFile.Delete();
                    // Polls every 500 ms for up to 10 seconds until the deleted file no longer
                    // shows; after the timeout the loop ends and File.Move is attempted
                    // regardless.
                    using (var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(10)))
                    {
                        do
                        {
                            finalDestinationFile.Refresh();
                            if (!finalDestinationFile.Exists) break;
                            Thread.Sleep(500);
                        } while (!timeout.Token.IsCancellationRequested);
                    }
                    File.Move(tempFile.FullName, finalDestinationFile.FullName);
                }
            }
        }

        /// <summary>
        /// Decides whether the cloud script for one position must be fetched again for an existing
        /// package. The current script name comes from the saved command line, parsed by
        /// CustomActionArguments, and the wanted URL comes from the matching pattern. A download
        /// happens when the wanted file is absent from folderPath, when the URL does not end with
        /// the current name, or when the package has no script there. Without a recommended script
        /// the result is false.
        /// </summary>
        public static bool UpdateCloudScriptFile(TordeNia.AppSettings packageFile, Package application, string folderPath, Enums.PrePostScriptType position, X509Certificate2 certificate, string storeName, string timestampServerUrl, bool enforceTimestamping, string tempFolderLocation, bool signDetectionSCripts, IDownloader downloader, AlroRex.ICertificateValidationManager certificateValidator, velveren.Logger.VelverenLogger logger = null)
        {
            logger?.LogDebug($"Looking if {position} needs to be changed for [{application.Sdp.GetCleanTitle()}]");
            var updated = false;

            // The saved command line is split on CustomActionArguments.CommandLineSeparator before
            // CustomActionArguments parses the parts.
            var commandlineArgs = packageFile.CommandLine.Split(CustomActionArguments.CommandLineSeparator);
            var customActionArgs = new CustomActionArguments(ref commandlineArgs);
            var packageScriptFile = customActionArgs.GetScriptName(position);
            var recommendedScriptFile = application.MatchingSearchPattern.GetScriptName(position);
            if (!string.IsNullOrWhiteSpace(recommendedScriptFile))
            {
                var resolvedFile = ResolveCloudScriptFileInfo(recommendedScriptFile, folderPath);
                switch (position)
                {
                    case Enums.PrePostScriptType.PostCommand:
                        if (application.MatchingSearchPattern.IsRecommendedPostScriptAccepted)
                        {
                            // The separate empty check matters because EndsWith with an empty
                            // string returns true. With the URL ending in post.ps1, a current name
                            // of post.ps1 and the file present, nothing is downloaded; a current
                            // name of old.ps1 triggers a download.
                            if (!resolvedFile.Exists || !recommendedScriptFile.EndsWith(packageScriptFile, StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(packageScriptFile))
                            {
                                // No certificate means an empty thumbprint, which makes
                                // DownloadCloudScript keep the original signature.
                                DownloadCloudScript(recommendedScriptFile, folderPath, certificate?.Thumbprint ?? string.Empty, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                                // Set whenever the condition holds, even if DownloadCloudScript
                                // then finds the file already at the destination and copies
                                // nothing.
                                updated = true;
                            }
                        }
                        break;
                    case Enums.PrePostScriptType.PreCommand:
                        if (application.MatchingSearchPattern.IsRecommendedPreScriptAccepted)
                        {
                            if (!resolvedFile.Exists || !recommendedScriptFile.EndsWith(packageScriptFile, StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(packageScriptFile))
                            {
                                DownloadCloudScript(recommendedScriptFile, folderPath, certificate?.Thumbprint ?? string.Empty, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                                updated = true;
                            }
                        }
                        break;
                    // The uninstall positions skip the accepted-flag check that the install
                    // positions apply.
                    case Enums.PrePostScriptType.PreCommandUninstall:
                        if (!resolvedFile.Exists || !recommendedScriptFile.EndsWith(packageScriptFile, StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(packageScriptFile))
                        {
                            DownloadCloudScript(recommendedScriptFile, folderPath, certificate?.Thumbprint ?? string.Empty, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                            updated = true;
                        }
                        break;
                    case Enums.PrePostScriptType.PostCommandUninstall:
                        if (!resolvedFile.Exists || !recommendedScriptFile.EndsWith(packageScriptFile, StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(packageScriptFile))
                        {
                            DownloadCloudScript(recommendedScriptFile, folderPath, certificate?.Thumbprint ?? string.Empty, storeName, timestampServerUrl, enforceTimestamping, tempFolderLocation, signDetectionSCripts, downloader, certificateValidator, logger);
                            updated = true;
                        }
                        break;
                    // Any other position value logs a warning and leaves the result false.
                    default:
                        logger?.LogWarning($"{position} passed into UpdateCloudScriptFile. Please use UpdateScriptFileInstead");
                        break;
                }
            }

            return updated;
        }
        /// <summary>
        /// Maps a script URL to the file it would occupy in destinationFolder, using the same
        /// last-segment rule as DownloadCloudScript, so the existence check and the download agree
        /// on the name.
        /// </summary>
        private static FileInfo ResolveCloudScriptFileInfo(string scriptPath, string destinationFolder)
        {
            var scriptUri = new Uri(scriptPath);
            var filename = scriptUri.Segments[scriptUri.Segments.GetUpperBound(0)];
            var existingPath = new FileInfo(Path.Combine(destinationFolder, filename));
            return existingPath;
        }


        /// <summary>
        /// Passes the file to CertManager.SignTextFile, reads the content back, and returns that
        /// text followed by an encoded-script block holding the same text in Base64. The file is
        /// not rewritten with the block, so callers must write the returned string themselves. The
        /// same useSccmEncoding flag selects both how GetFileContent reads the file and whether
        /// code page 1252 or UTF-8 without BOM produces the bytes that are encoded.
        /// </summary>
        public static string SignDetectionScript(string filename, string certThumbprint, string storeName, string timestampServerUrl, bool enforceTimestamping, bool useSccmEncoding = false)
        {
            CertManager.SignTextFile(filename, timestampServerUrl, certThumbprint, storeName, enforceTimestamping);
            var plainTextScriptContent = FileSystem.GetFileContent(filename, useSccmEncoding);
            var encodedScriptContent = useSccmEncoding ? Encoding.GetEncoding(1252).GetBytes(plainTextScriptContent) : utf8EncodingWithoutBom.GetBytes(plainTextScriptContent);
            var signedScriptContentBuilder = new StringBuilder(plainTextScriptContent);
            // Blank lines separate the block from the signed text before it and from anything
            // written after it.
            signedScriptContentBuilder.Append("\r\n\r\n# ENCODEDSCRIPT # Begin Configuration Manager encoded script block # ");
            signedScriptContentBuilder.Append(Convert.ToBase64String(encodedScriptContent));
            signedScriptContentBuilder.Append(" # ENCODEDSCRIPT# End Configuration Manager encoded script block\r\n\r\n");
            return signedScriptContentBuilder.ToString();
        }

        /// <summary>
        /// Copies the pattern's transform file, together with its resolved cab transform, into the
        /// bin folder. This happens only for MSI or MSP installers that have a TransformFile set;
        /// for other installers the setting is ignored.
        /// </summary>
        public static void CopyTransformFiles(Package package, string binFolderPath, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            var installerType = package.Sdp.GetInstallableItemType();
            if (!string.IsNullOrEmpty(package.MatchingSearchPattern.TransformFile))
            {
                if (installerType == InstallableItemType.MSI || installerType == InstallableItemType.MSP)
                {
                    var root = AlroRex.Services.ContentPathResolver.ResolveRootForRead(additionalContentRepository);
                    var transformFile = new TransformFile(AlroRex.Services.ContentPathResolver.Resolve(root, package.MatchingSearchPattern.TransformFile), AlroRex.Services.ContentPathResolver.Resolve(root, package.MatchingSearchPattern.CabTransformFile));
                    transformFile.CopyTo(binFolderPath, logger);
                }
            }
        }

        /// <summary>
        /// Form that writes an empty package ID.
        /// </summary>
        public static void CreatePackageFile(Package application, string path, CustomActionArguments customActionArgs, velveren.Logger.VelverenLogger logger = null)
        {
            CreatePackageFile(application, path, string.Empty, customActionArgs, logger);
        }

        /// <summary>
        /// Builds the TordeNia.AppSettings at path from the matching pattern's search, uninstall
        /// and install settings, the version taken from the SDP's cleaned title, and the delimited
        /// custom-action command line. It then saves it with SaveWithRetry. UpdateCloudScriptFile
        /// later reads this CommandLine back to find the current script names.
        /// </summary>
        public static void CreatePackageFile(Package application, string path, string packageId, CustomActionArguments customActionArgs, velveren.Logger.VelverenLogger logger = null)
        {
            string vendor = application.MatchingSearchPattern.Vendor;
            string productName = application.MatchingSearchPattern.Product;
            logger?.LogInformation(Resources.Info_CreatingPackageFileFor + productName + " using source path " + path);
            var settings = new TordeNia.AppSettings(path)
            {
                VendorName = vendor,
                ProductName = productName,
                ApplicationNameFilter = application.MatchingSearchPattern.SqlSearchInclude,
                ApplicationNameExclude = application.MatchingSearchPattern.SqlSearchExclude,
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
            settings.SaveWithRetry();
        }

        /// <summary>
        /// Copies each listed file, resolved through the additional content repository, straight
        /// into folderPath by leaf name, creating the folder first. A file already present by name
        /// is kept. A listed file that does not exist throws FileNotFoundException and stops the
        /// loop; files copied before it stay.
        /// </summary>
        public static void CopyAdditionalFiles(List<string> fileList, string folderPath, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            var destination = new DirectoryInfo(folderPath);
            if (!destination.Exists)
            {
                destination.Create();
            }

            var root = AlroRex.Services.ContentPathResolver.ResolveRootForRead(additionalContentRepository);
            foreach (var f in fileList)
            {
                var file = new FileInfo(AlroRex.Services.ContentPathResolver.Resolve(root, f));
                // The reserved-name check runs before the existence check, so a reserved name
                // fails even when its source is missing.
                ThrowIfReservedPackageFileName(file.Name, logger);
                var destinationFile = Path.Combine(folderPath, file.Name);
                if (file.Exists)
                {
                    if (!File.Exists(destinationFile))
                    {
                        logger?.LogDebug("Copying file: " + file.FullName);
                        file.CopyTo(destinationFile);
                    }
                    else
                    {
                        logger?.LogDebug(destinationFile + " is already in the folder.");
                    }
                }
                else
                {
                    logger?.LogWarning("Unable to find " + file.FullName);
                    throw new FileNotFoundException("Additional file [" + file.FullName + "] not found");
                }
            }
        }

        /// <summary>
        /// Copies each resolved folder into folderPath through the CopyTo extension with overwrite,
        /// after checking the folder's own name against the reserved names. Unlike
        /// CopyAdditionalFiles, this method does not create the destination. A missing source
        /// folder throws DirectoryNotFoundException.
        /// </summary>
        public static void CopyAdditionalFolders(List<string> folderList, string folderPath, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            var destination = new DirectoryInfo(folderPath);

            var root = AlroRex.Services.ContentPathResolver.ResolveRootForRead(additionalContentRepository);
            foreach (var f in folderList)
            {
                var sourceFolder = new DirectoryInfo(AlroRex.Services.ContentPathResolver.Resolve(root, f));
                ThrowIfReservedPackageFileName(sourceFolder.Name, logger);
                if (sourceFolder.Exists)
                {
                    logger?.LogDebug("Copying folder: " + sourceFolder.FullName);
                    sourceFolder.CopyTo(destination, overwrite: true);
                }
                else
                {
                    logger?.LogWarning("Unable to find " + sourceFolder.FullName);
                    throw new DirectoryNotFoundException("Additional folder [" + sourceFolder.FullName + "] not found");
                }
            }
        }

        /// <summary>
        /// Suffixes that turn a required runner file name into a reserved name.
        /// </summary>
        private static readonly string[] ReservedPackageFileSuffixes = { ".config", ".local" };

        /// <summary>
        /// True when the leaf name is the name of a shipped runner binary followed by .config or .local.
        /// </summary>
        public static bool IsReservedPackageFileName(string name)
        {
            // Compares the trimmed name case-insensitively with every requiredFiles entry plus
            // each suffix. If the list holds abc.exe, " ABC.EXE.Local " is reserved, but abc.exe
            // alone or abc.exe.config.bak is not. Null or whitespace is not reserved.
            if (string.IsNullOrWhiteSpace(name))
            {
                return false;
            }

            var trimmedName = name.Trim();
            return requiredFiles.Any(binary =>
                ReservedPackageFileSuffixes.Any(suffix =>
                    string.Equals(trimmedName, binary + suffix, StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>
        /// Names that are not reserved return at once; a reserved one is logged as an error and
        /// thrown as ReservedPackageFileException carrying the trimmed name.
        /// </summary>
        public static void ThrowIfReservedPackageFileName(string name, velveren.Logger.VelverenLogger logger = null)
        {
            if (!IsReservedPackageFileName(name))
            {
                return;
            }

            var exception = new ReservedPackageFileException(name.Trim());
            logger?.LogError(exception.Message, null);
            throw exception;
        }

        /// <summary>
        /// Checks only the direct children of folderPath, files and folders alike, so reserved
        /// names deeper in the tree are not found. A blank path or a missing folder returns without
        /// checking.
        /// </summary>
        public static void EnsurePackageRootHasNoReservedFiles(string folderPath, velveren.Logger.VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(folderPath))
            {
                return;
            }

            var root = new DirectoryInfo(folderPath);
            if (!root.Exists)
            {
                return;
            }

            foreach (var entry in root.EnumerateFileSystemInfos("*", SearchOption.TopDirectoryOnly))
            {
                ThrowIfReservedPackageFileName(entry.Name, logger);
            }
        }

        /// <summary>
        /// Checks in two passes: the top level of each content folder, then the last segment of
        /// each entry path. Null collections count as empty, and the first reserved name throws and
        /// ends both passes.
        /// </summary>
        public static void EnsureStagedContentHasNoReservedFiles(IEnumerable<string> contentFolders, IEnumerable<string> entryPaths, velveren.Logger.VelverenLogger logger = null)
        {
            foreach (var folder in contentFolders ?? Enumerable.Empty<string>())
            {
                EnsurePackageRootHasNoReservedFiles(folder, logger);
            }

            foreach (var path in entryPaths ?? Enumerable.Empty<string>())
            {
                ThrowIfReservedPackageFileName(GetLastPathSegment(path), logger);
            }
        }

        /// <summary>
        /// Trims whitespace and trailing separators, then returns the part after the last slash or
        /// backslash: dir\sub\ gives sub, a/b.exe.config gives b.exe.config, and name gives name.
        /// Null or whitespace comes back unchanged, which IsReservedPackageFileName treats as not
        /// reserved.
        /// </summary>
        private static string GetLastPathSegment(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return path;
            }

            var trimmed = path.Trim().TrimEnd('\\', '/');
            var separator = trimmed.LastIndexOfAny(new[] { '\\', '/' });
            return separator >= 0 ? trimmed.Substring(separator + 1) : trimmed;
        }

        /// <summary>
        /// Copies the logo into folderPath as a file named CompanyLogo, with no extension,
        /// overwriting any earlier one. Every failure, including a missing source, is logged and
        /// swallowed, so the calling step goes on without a logo.
        /// </summary>
        public static void CopyCompanyLogo(string folderPath, string companyLogoImagePath, string additionalContentRepository, velveren.Logger.VelverenLogger logger = null)
        {
            try
            {
                var root = AlroRex.Services.ContentPathResolver.ResolveRootForRead(additionalContentRepository);
                var sourceLogoPath = AlroRex.Services.ContentPathResolver.Resolve(root, companyLogoImagePath);
                var sourceFile = new FileInfo(sourceLogoPath);
                string destinationFile = Path.Combine(folderPath, "CompanyLogo");
                sourceFile.CopyTo(destinationFile, overwrite: true);
            }
            catch (Exception e)
            {
                logger?.LogException("while copying company logo image.", e);
            }
        }

        /// <summary>
        /// Returns the hives as PowerShell single-quoted strings for template insertion: System
        /// gives 'HKLM', User gives 'HKCU', and Any gives both. Any other value gives an empty
        /// string.
        /// </summary>
        public static string ResolveRegHivesToSearch(ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            var hivesToReturn = string.Empty;
            switch (installationBehavior)
            {
                case ScriptRunnerEnums.InstallationBehavior.System:
                    hivesToReturn = "'HKLM'";
                    break;
                case ScriptRunnerEnums.InstallationBehavior.User:
                    hivesToReturn = "'HKCU'";
                    break;
                case ScriptRunnerEnums.InstallationBehavior.Any:
                    hivesToReturn = "'HKLM','HKCU'";
                    break;
            }
            return hivesToReturn;
        }

        /// <summary>
        /// Reads the whole template, replaces each @-prefixed placeholder with values from
        /// powerShellInfo and returns the script text. The method disposes templateStream, so the
        /// caller must not reuse it. SQL LIKE wildcards in the name and version filters become
        /// PowerShell wildcards, % to * and _ to ?, so Foo% becomes Foo*. The regex is inserted as
        /// Base64 of its UTF-8 bytes, so it enters the template as plain Base64 characters.
        /// </summary>
        public static string CreateConfigMgrPowerShellDetectionScript(PowershellDetectionScriptInfo powerShellInfo, Stream templateStream, velveren.Logger.VelverenLogger logger = null)
        {
            logger?.LogInformation($"Creating ConfigMgr PowerShell {powerShellInfo.Purpose} script.");
            var scriptContent = string.Empty;
            using (var stream = templateStream)
            {
                using var reader = new StreamReader(stream);
                scriptContent = reader.ReadToEnd();
                scriptContent = scriptContent.Replace("@AppToSearch", powerShellInfo.SqlSearchInclude.Replace("%", "*").Replace("_", "?"));
                scriptContent = scriptContent.Replace("@AppToAvoid", powerShellInfo.SqlSearchExclude.Replace("%", "*").Replace("_", "?"));
                scriptContent = scriptContent.Replace("@AppMSICodeToSearch", powerShellInfo.MsiCode);
                scriptContent = scriptContent.Replace("@AppVersionToSearch", powerShellInfo.AppVersion);
                scriptContent = scriptContent.Replace("@AppVersionFilter", powerShellInfo.AppVersionFilter.Replace("%", "*").Replace("_", "?"));
                scriptContent = scriptContent.Replace("@Architecture", powerShellInfo.Architecture);
                scriptContent = scriptContent.Replace("@Purpose", powerShellInfo.Purpose.ToString());
                var hivesToSearch = ResolveRegHivesToSearch(powerShellInfo.InstallationBehavior);
                scriptContent = scriptContent.Replace("@HivesToSearch", hivesToSearch);
                scriptContent = scriptContent.Replace("@InstallerType", powerShellInfo.ExpectedRegistryKeyType.ToString());
                scriptContent = scriptContent.Replace("@RegexAppToSearch", Convert.ToBase64String(Encoding.UTF8.GetBytes(powerShellInfo.RegexAppToSearch)));
                // With no registry rules, the placeholder becomes an empty PowerShell hashtable
                // @{}.
                if (powerShellInfo.RegKeyDetection.Any())
                {
                    scriptContent = scriptContent.Replace("@RegKeyDetection", GetRegKeyDetectionHashTable(powerShellInfo.RegKeyDetection));
                }
                else
                {
                    scriptContent = scriptContent.Replace("@RegKeyDetection", "@{}");
                }
                // A SystemComponent value is inserted as its number; null inserts -1.
                if (powerShellInfo.SystemComponent != null)
                {
                    scriptContent = scriptContent.Replace("@SystemComponent", powerShellInfo.SystemComponent.Value.ToString());
                }
                else
                {
                    scriptContent = scriptContent.Replace("@SystemComponent", "-1");
                }
            }
            return scriptContent;
        }

        /// <summary>
        /// Fills the angle-bracket placeholders of the Intune template, disposes templateStream and
        /// returns the script text. Unlike the ConfigMgr builder, it expands choices into
        /// PowerShell fragments here: MSI or EXE key checks, the detection or requirement
        /// comparison, architecture-specific registry paths and an optional SystemComponent filter.
        /// When IntuneSynchronizationHelper.IsCursedNumber returns true for the final length, one
        /// space is appended.
        /// </summary>
        public static string CreateIntunePowerShellScript(PowershellDetectionScriptInfo powerShellInfo, string logName, Stream templateStream, velveren.Logger.VelverenLogger logger = null)
        {
            logger?.LogInformation($"Creating Intune PowerShell {powerShellInfo.Purpose} script.");
            var scriptContent = string.Empty;
            var assembly = Assembly.GetExecutingAssembly();
            using (var stream = templateStream)
            {
                using var reader = new StreamReader(stream);
                scriptContent = reader.ReadToEnd();
                scriptContent = scriptContent.Replace("<LogName>", logName);
                scriptContent = scriptContent.Replace("<AppToFind>", powerShellInfo.SqlSearchInclude.Replace("%", "*").Replace("_", "?"));
                scriptContent = scriptContent.Replace("<AppNameToExclude>", powerShellInfo.SqlSearchExclude.Replace("%", "*").Replace("_", "?"));
                scriptContent = scriptContent.Replace("<Purpose>", powerShellInfo.Purpose.ToString());
                scriptContent = scriptContent.Replace("<RegexAppToSearch>", Convert.ToBase64String(Encoding.UTF8.GetBytes(powerShellInfo.RegexAppToSearch)));
                switch (powerShellInfo.ExpectedRegistryKeyType)
                {
                    case PowershellDetectionScriptInfo.RegistryKeyValidation.Msi:
                        // Msi keeps only keys whose child name converts to a GUID, and Exe keeps
                        // only keys whose name does not; other types add no clause.
                        scriptContent = scriptContent.Replace("<MsiRequirementValidation>", @"-and[bool]($_.pschildname-as[guid]-is[guid])");
                        break;
                    case PowershellDetectionScriptInfo.RegistryKeyValidation.Exe:
                        scriptContent = scriptContent.Replace("<MsiRequirementValidation>", @"-and![bool]($_.pschildname-as[guid]-is[guid])");
                        break;
                    default:
                        scriptContent = scriptContent.Replace("<MsiRequirementValidation>", string.Empty);
                        break;
                }
                switch (powerShellInfo.Purpose)
                {
                    // Detection inserts the MSI code, -ge and "Detected"; Requirement inserts no
                    // MSI code, -lt and "Applicable".
                    case PowershellDetectionScriptInfo.ScriptPurpose.Detection:
                        scriptContent = scriptContent.Replace("<MSIProductCode>", powerShellInfo.MsiCode);
                        scriptContent = scriptContent.Replace("<ComparisonOperator>", "-ge");
                        scriptContent = scriptContent.Replace("<ExpectedOutput>", "Detected");
                        break;
                    case PowershellDetectionScriptInfo.ScriptPurpose.Requirement:
                        scriptContent = scriptContent.Replace("<MSIProductCode>", string.Empty);
                        scriptContent = scriptContent.Replace("<ComparisonOperator>", "-lt");
                        scriptContent = scriptContent.Replace("<ExpectedOutput>", "Applicable");
                        break;
                }
                scriptContent = scriptContent.Replace("<AppVersionToSearch>", powerShellInfo.AppVersion);
                scriptContent = scriptContent.Replace("<AppVersionFilter>", powerShellInfo.AppVersionFilter.Replace("%", "*").Replace("_", "?"));
                // x64 searches only 'software' and exits with 0 when the process is 32-bit
                // ([IntPtr]::Size of 4). x86 picks SOFTWARE in a 32-bit process and
                // SOFTWARE\wow6432node in a 64-bit one. Any other value searches 'software', plus
                // WOW6432NODE in a 64-bit process.
                switch (powerShellInfo.Architecture)
                {
                    case "x64":
                        scriptContent = scriptContent.Replace("<ArchitectureKeys>", "'software'");
                        scriptContent = scriptContent.Replace("<64on32Exit>", "if([IntPtr]::Size-eq4){exit 0};");
                        break;
                    case "x86":
                        scriptContent = scriptContent.Replace("<ArchitectureKeys>", @"$(if([IntPtr]::Size-eq4){'SOFTWARE'}else{'SOFTWARE\wow6432node'})");
                        scriptContent = scriptContent.Replace("<64on32Exit>", string.Empty);
                        break;
                    default:
                        scriptContent = scriptContent.Replace("<ArchitectureKeys>", @"'software',$(if([IntPtr]::Size-eq8){'SOFTWARE\WOW6432NODE'})");
                        scriptContent = scriptContent.Replace("<64on32Exit>", string.Empty);
                        break;
                }
                var hivesToSearch = ResolveRegHivesToSearch(powerShellInfo.InstallationBehavior);
                scriptContent = scriptContent.Replace("<HivesToSearch>", hivesToSearch);
                if (powerShellInfo.RegKeyDetection.Any())
                {
                    scriptContent = scriptContent.Replace("<RegKeyDetection>", powerShellInfo.ResolveRegKeyDetection());
                }
                else
                {
                    scriptContent = scriptContent.Replace("<RegKeyDetection>", string.Empty);
                }
                // With a value, the script selects SystemComponent as column s cast to int and
                // requires it to equal the value; without one, all three placeholders are removed.
                if (powerShellInfo.SystemComponent != null)
                {
                    scriptContent = scriptContent.Replace("<SystemComponentPropertySelect>", ",($q='SystemComponent')");
                    scriptContent = scriptContent.Replace("<SystemComponentProperty>", ",@{l='s';e={[int]$_.$q}}");
                    scriptContent = scriptContent.Replace("<SystemComponentValidation>", $@"-and$_.s-eq{powerShellInfo.SystemComponent}");
                }
                else
                {
                    scriptContent = scriptContent.Replace("<SystemComponentPropertySelect>", string.Empty);
                    scriptContent = scriptContent.Replace("<SystemComponentProperty>", string.Empty);
                    scriptContent = scriptContent.Replace("<SystemComponentValidation>", string.Empty);
                }
            }
            logger?.LogDebug($"Intune detection script is {scriptContent.Length} bytes long.");
            // The check runs after all replacements, so it sees the final length.
            if (IntuneSynchronizationHelper.IsCursedNumber(scriptContent.Length))
            {
                scriptContent = scriptContent + " ";
            }
            return scriptContent;
        }

        /// <summary>
        /// Builds a PowerShell hashtable literal keyed by small hashtables of key and value name.
        /// For key K, value V, data D, WOW6432Node true and an operator described as eq, the entry
        /// is @{'K' = 'V'} = @{Value = 'D';WOW6432Node = $True; Operator = 'eq'};. All entries sit
        /// inside one outer @{...}. The boolean prints as True or False, which becomes PowerShell's
        /// $True or $False.
        /// </summary>
        private static string GetRegKeyDetectionHashTable(List<RegistryDetection> regKeyDetection)
        {
            var hashtableBuilder = new StringBuilder();
            hashtableBuilder.Append("@{");
            foreach (var regKeyEntry in regKeyDetection)
            {
                hashtableBuilder.Append(@"@{'" + regKeyEntry.RegistryKey + @"' = '" + regKeyEntry.RegistryValue + "'} = @{");
                hashtableBuilder.Append(
                    $@"Value = '{regKeyEntry.RegistryData}';" +
                    $@"WOW6432Node = ${regKeyEntry.IsWow6432Node}; " +
                    $@"Operator = '{regKeyEntry.TestComparisonOperator.GetDescription()}'}};");
            }
            hashtableBuilder.Append("}");
            return hashtableBuilder.ToString();
        }

        /// <summary>
        /// WinGet packages are checked before custom-pipeline ones, so a package that is both gets
        /// the external-apps folder; a null package gets the default name.
        /// </summary>
        public static string GetConfigMgrDetectionScriptFolderName(Package package)
        {
            if (package?.IsWinGet == true)
            {
                return "Detection Method Scripts for External Apps";
            }
            if (package?.UsesCustomPublishingPipeline == true)
            {
                return "Detection Method Scripts for Custom Apps";
            }
            return "Detection Method Scripts";
        }

        /// <summary>
        /// WinGet packages split only into updates and everything else. Other packages get one
        /// folder per Intune object type, and unlisted types share the plain Intune folder.
        /// </summary>
        public static string GetIntuneDetectionScriptFolderName(Package package, Enums.IntuneObjectType packageType)
        {
            if (package?.IsWinGet == true)
            {
                switch (packageType)
                {
                    case Enums.IntuneObjectType.Update:
                    case Enums.IntuneObjectType.CustomUpdate:
                        return "Detection Method Scripts for External Intune Updates";
                    default:
                        return "Detection Method Scripts for External Intune Apps";
                }
            }

            switch (packageType)
            {
                case Enums.IntuneObjectType.Application:
                    return "Detection Method Scripts for Intune";
                case Enums.IntuneObjectType.CustomApplication:
                    return "Detection Method Scripts for Custom Intune Apps";
                case Enums.IntuneObjectType.Update:
                    return "Detection Method Scripts for Intune Updates";
                case Enums.IntuneObjectType.CustomUpdate:
                    return "Detection Method Scripts for Custom Intune Updates";
                default:
                    return "Detection Method Scripts for Intune";
            }
        }

        /// <summary>
        /// Uses the same branching as GetIntuneDetectionScriptFolderName and returns one log file
        /// name per case.
        /// </summary>
        public static string GetIntuneDetectionScriptLogFileName(Package package, Enums.IntuneObjectType packageType)
        {
            if (package?.IsWinGet == true)
            {
                switch (packageType)
                {
                    case Enums.IntuneObjectType.Update:
                    case Enums.IntuneObjectType.CustomUpdate:
                        return "RallaTix-ExternalSoftwareUpdateDetectionScript.log";
                    default:
                        return "RallaTix-ExternalSoftwareDetectionScript.log";
                }
            }

            switch (packageType)
            {
                case Enums.IntuneObjectType.Application:
                    return "RallaTix-SoftwareDetectionScript.log";
                case Enums.IntuneObjectType.CustomApplication:
                    return "RallaTix-CustomSoftwareDetectionScript.log";
                case Enums.IntuneObjectType.Update:
                    return "RallaTix-SoftwareUpdateDetectionScript.log";
                case Enums.IntuneObjectType.CustomUpdate:
                    return "RallaTix-CustomSoftwareUpdateDetectionScript.log";
                default:
                    return "RallaTix-SoftwareDetectionScript.log";
            }
        }

        /// <summary>
        /// Writes the script as "&lt;sanitized title&gt;.ps1" inside folderName under
        /// FileSystem.GetCurrentDirectory. It creates the folder when missing and deletes any
        /// earlier file first. useSccmEncoding selects code page 1252, as in SignDetectionScript;
        /// otherwise UTF-8 without BOM is used.
        /// </summary>
        public static FileInfo SaveDetectionScript(string scriptContent, string appTitle, string folderName, bool useSccmEncoding = false)
        {
            // Path.Combine returns folderName unchanged if it is rooted, so only a relative name
            // ends up under the current directory.
            var detectionScriptFolder = new DirectoryInfo(Path.Combine(FileSystem.GetCurrentDirectory(), folderName));
            if (!detectionScriptFolder.Exists) detectionScriptFolder.Create();

            var detectionScript = new FileInfo(Path.Combine(detectionScriptFolder.FullName, FileSystem.SanitizeFilename(appTitle) + ".ps1"));
            if (detectionScript.Exists) detectionScript.Delete();

            // Neither encoding writes a byte order mark, so the file begins directly with the
            // script text.
            using (var sw = new StreamWriter(detectionScript.FullName, false, useSccmEncoding ? Encoding.GetEncoding(1252) : utf8EncodingWithoutBom))
                sw.Write(scriptContent);

            return detectionScript;

        }

        /// <summary>
        /// Only a stored value of 1 turns timestamping off; a missing value gives false. A value
        /// that is not an int makes the cast throw, which is logged and also gives false.
        /// </summary>
        public static bool IsBypassTimestampingRequested(velveren.Logger.VelverenLogger logger = null)
        {
            try
            {
                object? registryData = GetRegistryData(nameof(IWorkerTask.DisableTimestamping));
                if (registryData != null && (int)registryData == 1)
                {
                    logger?.LogInformation("Disabling Timestamping as per registry setting.");
                    return true;
                }
            }
            catch (Exception ex)
            {
                logger?.LogException($"while reading «{nameof(IWorkerTask.DisableTimestamping)}» registry value", ex);
            }
            return false;
        }

        /// <summary>
        /// Returns the extra save path for detection scripts from the registry, or an empty string
        /// when the value is absent or reading fails. A found value is logged at warning level.
        /// </summary>
        public static string GetDetectionScriptBackupLocation(velveren.Logger.VelverenLogger logger = null)
        {
            try
            {
                object? registryData = GetRegistryData(nameof(IWorkerTask.DetectionMethodScriptsAddtionalSavePath));
                if (registryData != null)
                {
                    string detectionMethodScriptAddtionalSavePath = registryData.ToString()!;
                    logger?.LogWarning($"{nameof(IWorkerTask.DetectionMethodScriptsAddtionalSavePath)} = " + detectionMethodScriptAddtionalSavePath);
                    return detectionMethodScriptAddtionalSavePath;
                }
            }
            catch (Exception ex)
            {
                logger?.LogException($"while reading «{nameof(IWorkerTask.DetectionMethodScriptsAddtionalSavePath)}» registry value", ex);
            }
            return string.Empty;
        }

        /// <summary>
        /// Opens the service's key under HKLM\SOFTWARE read-only and returns the named value, or
        /// null when the key or the value is missing. Exceptions are left to the callers, which
        /// catch them.
        /// </summary>
        public static object? GetRegistryData(string valueName)
        {
            RegistryKey prod = Registry.LocalMachine;
            var key = prod.OpenSubKey("SOFTWARE\\RallaTix Publishing Service", false);
            return key?.GetValue(valueName, null);
        }


        /// <summary>
        /// Replaces tokens `%Version%` and `%VendorName%` in CommandLine argument if any
        /// </summary>
        /// <param name="package">The application</param>
        /// <param name="customActionArg">The custom action arguments to be replaced</param>
        internal static void ReplaceScriptArgumentTokens(Package package, CustomActionArguments customActionArg, velveren.Logger.VelverenLogger logger = null)
        {
            // Overwrites all four pre/post argument lines in customActionArg with the pattern's
            // lines after token replacement; only the two install arguments are logged afterwards.
            logger?.LogDebug("Replacing tokens, if any, in Pre/Post scripts argument-line");

            customActionArg.PreCommandArgument = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PreCommandArgument);
            customActionArg.PostCommandArgument = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PostCommandArgument);
            customActionArg.PreCommandArgumentUninstall = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PreCommandArgumentUninstall);
            customActionArg.PostCommandArgumentUninstall = ReplaceScriptArgumentToken(package, package.MatchingSearchPattern.PostCommandArgumentUninstall);

            logger?.LogDebug($"PreCommandArgument: {customActionArg.PreCommandArgument}");

            logger?.LogDebug($"PostCommandArgument: {customActionArg.PostCommandArgument}");
        }

        /// <summary>
        /// Vendor 'A&amp;B' replaces %VendorName% with the Base64 of its UTF-8 bytes, while
        /// %Version% and %PackageID% are inserted as plain text.
        /// </summary>
        public static string ReplaceScriptArgumentToken(Package package, string tokenizedString)
        {
            // Token values are delimited as base 64 string to allow support of special characters ('%CommandLineSeparator%' for example)
            return ReplaceTokens(package, tokenizedString, true);
        }

        /// <summary>
        /// Replaces five tokens case-insensitively with package values. Vendor, product and
        /// original SDP title are Base64-encoded when requested; the version from
        /// ExtractReleaseNumber and the SDP PackageId are inserted as plain text either way.
        /// Without Base64, a null vendor, product or title becomes an empty string. "-v %version%
        /// -id %PackageID%" becomes "-v " plus the release number plus " -id " plus the package id.
        /// </summary>
        internal static string ReplaceTokens(Package package, string tokenizedString, bool useBase64Encoding)
        {
            var toBeReplaced = tokenizedString;

            string vendor = package.MatchingSearchPattern.Vendor;
            string productName = package.MatchingSearchPattern.Product;
            string version = package.Sdp.Title.ExtractReleaseNumber();

            toBeReplaced = ReplaceToken(toBeReplaced, "%VendorName%", useBase64Encoding ? GetBase64String(vendor) : vendor ?? "");
            toBeReplaced = ReplaceToken(toBeReplaced, "%ProductName%", useBase64Encoding ? GetBase64String(productName) : productName ?? "");
            toBeReplaced = ReplaceToken(toBeReplaced, "%Version%", version);
            toBeReplaced = ReplaceToken(toBeReplaced, "%OriginalName%", useBase64Encoding ? GetBase64String(package.Sdp.Title) : package.Sdp.Title ?? "");

            toBeReplaced = ReplaceToken(toBeReplaced, "%PackageID%", package.Sdp.PackageId.ToString());

            return toBeReplaced;
        }

        /// <summary>
        /// Case-insensitive check for %Version% only; other tokens are not considered.
        /// </summary>
        internal static bool ContainsVersionToken(string tokenizedString)
        {
            return tokenizedString.Contains("%Version%", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Replaces every occurrence by rebuilding the string around the first case-insensitive
        /// match and searching again from the start. With token %X% and value 1, "a%X%b%x%" becomes
        /// "a1b%x%" and then "a1b1".
        /// </summary>
        private static string ReplaceToken(string tokenizedString, string token, string tokenValue)
        {
            int tokenPosition = tokenizedString.IndexOf(token, StringComparison.InvariantCultureIgnoreCase);
            while (tokenPosition != -1)
            {
                tokenizedString = tokenizedString.Substring(0, tokenPosition) + tokenValue + tokenizedString.Substring(tokenPosition + token.Length, tokenizedString.Length - tokenPosition - token.Length);
                tokenPosition = tokenizedString.IndexOf(token, StringComparison.InvariantCultureIgnoreCase);
            }
            return tokenizedString;
        }

        /// <summary>
        /// Encodes the UTF-8 bytes in Base64, so non-ASCII characters take several bytes each
        /// before encoding.
        /// </summary>
        private static string GetBase64String(string originalString)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(originalString));
        }

        /// <summary>
        /// Gets the install information of the latest completed update for a given product ID
        /// </summary>
        /// <param name="productId">The product's guid</param>
        /// <returns>The install update information of that update's revision</returns>
        public static async Task<AlroRex.Cloud.Api.Storage.InstallUpdateInfo> GetInstallFileInfoAsync(Guid productId, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken)
        {
            // Two sequential calls: the catalog returns the product's latest completed update,
            // whose update id and revision id then select the install info from storage. Results
            // are returned as the services give them.
            var latestCompletedUpdate = await velverenCatalogService.GetLatestCompletedUpdateByProductIdAsync(productId.ToString(), cancellationToken);
            var packageFileInfo = await velverenStorageService.GetInstallUpdateInfoForRevisionAsync(latestCompletedUpdate.Update.Id, latestCompletedUpdate.RevisionId, cancellationToken);
            return packageFileInfo;
        }

        /// <summary>
        /// Resolves the download information for a custom app, converting the known
        /// missing-content cases into a typed exception.
        /// </summary>
        private static AlroRex.Cloud.Api.Storage.InstallUpdateInfo ResolveCustomAppInstallFileInfo(Package application, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, velveren.Logger.VelverenLogger logger = null)
        {
            // Runs the same catalog-then-storage lookup synchronously for a custom app. It throws
            // CustomAppContentMissingException for each known gap: no completed update, an update
            // flagged for re-upload, a 400 or 404 from storage, or an answer without an InstallUrl
            // or update files. Other errors pass through unchanged. The pattern's ProductId must
            // have a value.
            var latestCompletedUpdate = velverenCatalogService.GetLatestCompletedUpdateByProductIdAsync(
                application.MatchingSearchPattern.ProductId!.Value.ToString(), cancellationToken).GetAwaiter().GetResult();

            if (latestCompletedUpdate?.Update == null)
            {
                throw NewContentMissingException(application, "The cloud catalog returned no completed update for this custom app.", null, logger);
            }
            // Any entry in RequireReupload counts as missing content, even before storage is
            // asked.
            if (latestCompletedUpdate.Update.RequireReupload?.Count > 0)
            {
                throw NewContentMissingException(application, "The cloud catalog reports this custom app's staged binary requires re-upload.", null, logger);
            }

            AlroRex.Cloud.Api.Storage.InstallUpdateInfo packageFileInfo;
            try
            {
                packageFileInfo = velverenStorageService.GetInstallUpdateInfoForRevisionAsync(
                    latestCompletedUpdate.Update.Id, latestCompletedUpdate.RevisionId, cancellationToken).GetAwaiter().GetResult();
            }
            catch (AlroRex.OpenAPIs.Exceptions.ApiException ex) when (ex.StatusCode == 400 || ex.StatusCode == 404)
            {
                // The response body becomes the server detail that is logged and stored on the
                // exception, and the ApiException is kept as the inner exception.
                throw NewContentMissingException(application, ex.Response, ex, logger);
            }

            // Both an install URL and at least one update file are required, because
            // GetPayloadFile and ResolveCustomAppDigest read them.
            if (string.IsNullOrEmpty(packageFileInfo.InstallUrl) || packageFileInfo.UpdateFiles == null || packageFileInfo.UpdateFiles.Count == 0)
            {
                throw NewContentMissingException(application, "The cloud storage service returned no downloadable source file for this custom app.", null, logger);
            }

            return packageFileInfo;
        }

        /// <summary>
        /// Returns the ScupDigest of the file that GetDownloadFileInfo picks from the update files;
        /// an InvalidOperationException from that pick is converted into a content-missing
        /// exception.
        /// </summary>
        private static string ResolveCustomAppDigest(Package application, AlroRex.Cloud.Api.Storage.InstallUpdateInfo packageFileInfo, velveren.Logger.VelverenLogger logger = null)
        {
            try
            {
                return packageFileInfo.UpdateFiles.GetDownloadFileInfo().ScupDigest;
            }
            catch (InvalidOperationException ex)
            {
                throw NewContentMissingException(application, "The cloud storage service did not return exactly one downloadable source file for this custom app.", ex, logger);
            }
        }

        /// <summary>
        /// Builds the typed exception from the pattern's vendor, product and product id but does
        /// not throw it; a non-blank server detail is also logged at debug level.
        /// </summary>
        private static AlroRex.Exceptions.CustomAppContentMissingException NewContentMissingException(Package application, string serverDetail, Exception innerException, velveren.Logger.VelverenLogger logger = null)
        {
            if (!string.IsNullOrWhiteSpace(serverDetail))
            {
                logger?.LogDebug($"AB#54210 custom app '{application?.MatchingSearchPattern?.Product}' (product {application?.MatchingSearchPattern?.ProductId}) content-missing server detail: {serverDetail}");
            }
            return new AlroRex.Exceptions.CustomAppContentMissingException(
                application.MatchingSearchPattern.Vendor,
                application.MatchingSearchPattern.Product,
                application.MatchingSearchPattern.ProductId,
                serverDetail,
                innerException);
        }

        /// <summary>
        /// Clears the memo of custom apps whose staged content was seen missing. Call once per
        /// publishing run at the start, so a recovered upload is retried.
        /// </summary>
        public static void ResetCustomAppContentPreflight()
        {
            // After clearing, ThrowIfContentKnownMissing finds nothing until the next preflight
            // records a problem again.
            _customAppsWithMissingContent.Clear();
        }

        /// <summary>
        /// Resolves the staged content of every cloud-hosted custom app up front, recording the
        /// products whose content is missing so they are skipped for the rest of the run.
        /// Each product is inspected once per call.
        /// </summary>
        public static IReadOnlyList<AlroRex.Exceptions.CustomAppContentMissingException> PreflightCustomAppContent(IEnumerable<Package> applications, IVelverenCloudCatalogService velverenCatalogService, IVelverenStorageService velverenStorageService, CancellationToken cancellationToken, velveren.Logger.VelverenLogger logger = null)
        {
            // Walks the packages once and runs the full install-info and digest resolution for
            // each cloud-hosted one with a ProductId not yet seen in this call. A content-missing
            // exception goes into the shared memo and into the returned list. Cancellation stops
            // the walk and returns what was found so far. Null input gives an empty list.
            var problems = new List<AlroRex.Exceptions.CustomAppContentMissingException>();
            if (applications == null)
            {
                return problems;
            }

            var inspected = new HashSet<Guid>();
            foreach (var application in applications)
            {
                // Checked before each package, so a cancelled run returns its partial list without
                // throwing.
                if (cancellationToken.IsCancellationRequested)
                {
                    break;
                }
                // Null entries and packages without cloud-hosted content are not inspected.
                if (application?.HasCloudHostedContent != true)
                {
                    continue;
                }
                var productId = application.MatchingSearchPattern?.ProductId;
                // HashSet.Add returns false for a repeat, so two packages of one product cost a
                // single lookup.
                if (productId == null || !inspected.Add(productId.Value))
                {
                    continue;
                }
                try
                {
                    var packageFileInfo = ResolveCustomAppInstallFileInfo(application, velverenCatalogService, velverenStorageService, cancellationToken, logger);
                    ResolveCustomAppDigest(application, packageFileInfo, logger);
                }
                catch (AlroRex.Exceptions.CustomAppContentMissingException missing)
                {
                    // The indexer replaces any earlier entry for the id, so the memo keeps the
                    // latest problem.
                    _customAppsWithMissingContent[productId.Value] = missing;
                    problems.Add(missing);
                }
                catch (Exception)
                {
                    // Other failures stay in the existing error path.
                }
            }
            return problems;
        }

        /// <summary>
        /// Rethrows the memoised problem for a custom app whose staged content was already found
        /// missing this run, so no second request is made.
        /// </summary>
        private static void ThrowIfContentKnownMissing(Package application)
        {
            // Throws a new exception built from the stored one's fields instead of rethrowing the
            // stored instance, so each caller gets its own exception object. Packages without a
            // ProductId or without a memo entry pass through.
            var productId = application.MatchingSearchPattern?.ProductId;
            if (productId == null || !_customAppsWithMissingContent.TryGetValue(productId.Value, out var missing))
            {
                return;
            }
            throw new AlroRex.Exceptions.CustomAppContentMissingException(missing.Vendor, missing.ProductName, missing.ProductId, missing.ServerDetail, missing.InnerException);
        }

        /// <summary>
        /// Describes the first installable item's source file as a PayloadFile to download into
        /// rootFolder. For cloud-hosted content it rethrows a known missing-content problem and
        /// then writes the resolved install URL and digest onto the SDP's original source file, so
        /// the package passed by ref is changed. For zipped content it lists every uploaded non-zip
        /// file with its digest for ValidateZip. WinGet packages then take their digest and
        /// algorithm from GetWinGetExpectedDigest.
        /// </summary>
        public static PayloadFile GetPayloadFile(
            ref Package application,
            string rootFolder,
            IVelverenCloudCatalogService velverenCatalogService,
            IVelverenStorageService velverenStorageService,
            CancellationToken cancellationToken)
        {
            var originFile = application.Sdp.InstallableItems[0].OriginalSourceFile;
            string expectedDigest;
            // SHA1 unless the WinGet branch picks SHA256.
            DigestAlgorithm expectedDigestAlgorithm = DigestAlgorithm.Sha1;
            var additionalFiles = new Dictionary<string, string>();
            // For packages without cloud-hosted content this result is final; the cloud branch
            // recomputes it after setting the source.
            bool zipped = application.Sdp.IsZippedContent();
            if (application.HasCloudHostedContent)
            {
                // Previously known-missing staged content is skipped here without another request.
                ThrowIfContentKnownMissing(application);

                // OriginUri and Digest come from the resolved install update information.
                var packageFileInfo = ResolveCustomAppInstallFileInfo(application, velverenCatalogService, velverenStorageService, cancellationToken);
                application.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri = new Uri(packageFileInfo.InstallUrl);
                application.Sdp.InstallableItems[0].OriginalSourceFile.Digest = ResolveCustomAppDigest(application, packageFileInfo);
                // Re-evaluate now that the download source is set.
                zipped = application.Sdp.IsZippedContent();
                // Read back from the SDP right after it was written, so the payload and the SDP
                // hold the same digest.
                expectedDigest = application.Sdp.InstallableItems[0].OriginalSourceFile.Digest;
                if (zipped)
                {
                    // Keys are file names and Dictionary.Add throws on a duplicate, so the
                    // uploaded non-zip files need distinct names.
                    foreach (var uploadedFile in packageFileInfo.UpdateFiles.Where(uf => uf.Type != AlroRex.Cloud.Api.StorageUpload.UpdateFileType.Zip))
                    {
                        additionalFiles.Add(uploadedFile.FileName, uploadedFile.ScupDigest);
                    }
                }
            }
            else
            {
                expectedDigest = originFile.Digest;
            }

            
            if (application.IsWinGet)
            {
                // WinGet installers may come with only one of the digests; see GetWinGetExpectedDigest.
                expectedDigest = GetWinGetExpectedDigest(originFile, out expectedDigestAlgorithm);
            }

            // The destination is the zip name when zipped and the main file name otherwise; for
            // cloud-hosted content this uses the re-evaluated flag.
            var zipFilename = zipped ? application.Sdp.GetZipFile() : application.Sdp.GetMainFile();
            var tmpFile = new PayloadFile()
            {
                Title = application.Sdp.GetCleanTitle(),
                Source = originFile.OriginUri,
                DestinationFile = new FileInfo(Path.Combine(rootFolder, zipFilename)),
                ExpectedDigest = expectedDigest,
                ExpectedDigestAlgorithm = expectedDigestAlgorithm,
                FileId = application.Sdp.PackageId,
                CacheFile = application.CacheDownload,
                AdditionalFiles = additionalFiles,
                AdditionalDownloadHeaders = application.MatchingSearchPattern.AdditionalDownloadHeaders,
                RandomByteCount = application.MatchingSearchPattern.RandomByteCount
            };
            return tmpFile;
        }

        /// <summary>
        /// Uses the SHA1 digest when it is verifiable, otherwise the additional SHA256 digest,
        /// otherwise reports UNKNOWN.
        /// </summary>
        private static string GetWinGetExpectedDigest(FileForInstallableItem originFile, out DigestAlgorithm algorithm)
        {
            // The SHA1 Digest is used when PayloadVerifier accepts it, then the SHA256
            // AdditionalDigest; otherwise the literal "UNKNOWN" is returned with SHA1 reported. A
            // null originFile reaches the last case.
            if (PayloadVerifier.IsVerifiableDigest(originFile?.Digest))
            {
                algorithm = DigestAlgorithm.Sha1;
                return originFile.Digest;
            }
            if (PayloadVerifier.IsVerifiableDigest(originFile?.AdditionalDigest))
            {
                algorithm = DigestAlgorithm.Sha256;
                return originFile.AdditionalDigest;
            }
            algorithm = DigestAlgorithm.Sha1;
            return "UNKNOWN";
        }

        /// <summary>
        /// Final gate on the payload the publishing worker is about to package.
        ///   • A catalog digest, when present, is checked against the payload.
        ///   • A missing catalog digest is not turned into a failure, so a package that currently
        ///     publishes without one keeps publishing.
        /// </summary>
        public static bool ValidatePayload(
            PayloadFile payloadFile,
            ref Notification notif,
            velveren.Logger.VelverenLogger logger = null)
        {
            // Returns true when there is no expected digest or when
            // PayloadVerifier.MatchesCatalogDigest accepts the file at DestinationFile. On a
            // mismatch or any exception it returns false and marks notif DigestFailed and Failed,
            // with the reason as ErrorMessage. notif is changed only on failure.
            try
            {
                if (string.IsNullOrEmpty(payloadFile.ExpectedDigest))
                {
                    logger?.LogDebug("No catalog digest is published for " + payloadFile.Title +
                        ", so the payload about to be packaged cannot be verified [" +
                        payloadFile.DestinationFile.FullName + "]");
                    return true;
                }

                if (PayloadVerifier.MatchesCatalogDigest(payloadFile, payloadFile.DestinationFile.FullName, out var reason))
                {
                    logger?.LogDebug("Digest of the payload about to be packaged matches the digest in the catalog [" +
                        payloadFile.DestinationFile.FullName + "]");
                    return true;
                }

                // The reason from MatchesCatalogDigest is passed unchanged to both the log and the
                // notification.
                var failureReason = "Refusing to package " + payloadFile.Title + ": " + reason;
                logger?.LogError(failureReason, null);
                notif.Cause = Enums.Causes.DigestFailed;
                notif.Status = PublishingResult.Failed;
                notif.ErrorMessage = failureReason;
                return false;
            }
            catch (Exception ex)
            {
                var failureReason = "Unable to verify the payload of " + payloadFile.Title + " before packaging it: " + ex.Message;
                logger?.LogException("while verifying the payload of " + payloadFile.Title + " before packaging it", ex);
                notif.Cause = Enums.Causes.DigestFailed;
                notif.Status = PublishingResult.Failed;
                notif.ErrorMessage = failureReason;
                return false;
            }
        }

        /// <summary>
        /// WinGet can generate the SDP before the external installer has been downloaded and
        /// verified. After the worker has matched that payload against the SHA256 published by
        /// WinGet, carry the SHA1 forward in the package SDP too.
        /// </summary>
        public static void StampVerifiedSha1Digest(Package application, PayloadFile payloadFile, velveren.Logger.VelverenLogger logger = null)
        {
            // Acts only when every guard passes: a WinGet package whose SDP Digest is not
            // verifiable, plus a payload with a destination file whose expected digest is a
            // verifiable SHA256. It then computes the digest of the file on disk with
            // PayloadVerifier.ComputeDigest, passing RandomByteCount, and stores it as the SDP
            // Digest. Errors are logged and swallowed, and the SDP keeps its earlier value.
            try
            {
                if (application?.IsWinGet != true) return;
                var originFile = application.Sdp?.InstallableItems?.FirstOrDefault()?.OriginalSourceFile;
                if (originFile == null) return;
                // An SDP that already holds a verifiable digest is left as it is.
                if (PayloadVerifier.IsVerifiableDigest(originFile.Digest)) return;
                if (payloadFile?.DestinationFile == null) return;
                if (payloadFile.ExpectedDigestAlgorithm != DigestAlgorithm.Sha256) return;
                if (!PayloadVerifier.IsVerifiableDigest(payloadFile.ExpectedDigest)) return;

                var verifiedFile = payloadFile.DestinationFile;
                // The stored value is computed from the downloaded file, not copied from the
                // expected digest.
                originFile.Digest = PayloadVerifier.ComputeDigest(verifiedFile.FullName, payloadFile.RandomByteCount);
                logger?.LogDebug($"Recorded the SHA1 [{originFile.Digest}] of the verified external payload in the SDP for {payloadFile.Title}");
            }
            catch (Exception ex)
            {
                logger?.LogException($"while recording the SHA1 of the verified external payload of {payloadFile?.Title}", ex);
            }
        }

        /// <summary>
        /// Extracts a .zip into cacheFolder and checks that each AdditionalFiles entry exists
        /// somewhere in the extracted tree with its recorded digest. The first missing name or
        /// digest mismatch fills notif and stops the checks; extraction or hashing errors are
        /// logged and also count as failure. On failure the zip is copied into the system temp
        /// folder, overwriting. A name without the .zip extension throws
        /// ArgumentOutOfRangeException before anything is extracted or deleted.
        /// </summary>
        public static bool ValidateZip(DirectoryInfo cacheFolder, string zipFile, PayloadFile installFileInfo, ref Notification notif, velveren.Logger.VelverenLogger logger = null, bool deleteZipFileAfterValidation = true)
        {
            bool extractZipFailed = false;

            if (!cacheFolder.Exists)
                cacheFolder.Create();


            if (Path.GetExtension(zipFile).Equals(".zip", StringComparison.InvariantCultureIgnoreCase))
            {
                try
                {
                    logger?.LogInformation("Zip file identified - will extract [" + zipFile + "] to [" + cacheFolder.FullName + "]");
                    // This ExtractToDirectory overload throws when a file it would write already
                    // exists in cacheFolder; that lands in the catch below as a failure.
                    ZipFile.ExtractToDirectory(zipFile, cacheFolder.FullName);
                    
                    foreach (var uploadedFile in installFileInfo.AdditionalFiles)
                    {
                        bool foundFile = false;
                        // The expected name is searched for in every subfolder, so a file at any
                        // depth counts.
                        var expectedFilePaths = Directory.GetFiles(cacheFolder.FullName, uploadedFile.Key, SearchOption.AllDirectories);
                        // No file of that name at all fails with ZipValidation; a name found only
                        // with other digests fails with DigestFailed below.
                        if (!expectedFilePaths.Any()){
                            logger?.LogError("A file is missing from zip [" + zipFile + "] [Expected: " + uploadedFile.Key + "]", null);
                            notif.Cause = Enums.Causes.ZipValidation;
                            notif.Status = PublishingResult.Failed;
                            notif.ErrorMessage = "A file is missing from zip [" + zipFile + "] [Expected: " + uploadedFile.Key + "]";
                            extractZipFailed = true;
                            break;
                        }

                        foreach (var extractedFile in expectedFilePaths)
                        {
                            var extractedHash = VelverenSecurity.GetDigest(extractedFile);
                            // Case-insensitive comparison with the digest helper's result; one
                            // file with the right name and digest satisfies the entry even if
                            // others of that name differ.
                            if (string.Compare(uploadedFile.Value, extractedHash, true) == 0)
                            {
                                foundFile = true;
                                break;
                            }
                        }

                        if (!foundFile)
                        {
                            var failureReason = "Unable to find a file with name [" + uploadedFile.Key + "] and expected hash [" + uploadedFile.Value + "] in the extracted zip [" + zipFile + "]";
                            logger?.LogError(failureReason, null);
                            notif.Cause = Enums.Causes.DigestFailed;
                            notif.Status = PublishingResult.Failed;
                            notif.ErrorMessage = failureReason;
                            extractZipFailed = true;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    logger?.LogException("while extracting a zip file for validation - " + zipFile, ex);
                    extractZipFailed = true;
                }
            }
            else
            {
                throw new ArgumentOutOfRangeException("zipFile");
            }

            if (extractZipFailed)
            {
                // The copy is made before the delete below, so a failed zip survives in the temp
                // folder even when deletion was requested.
                var newZipFilename = Path.Combine(Path.GetTempPath(), Path.GetFileName(zipFile));
                logger?.LogError("Extraction of the zip file [" + zipFile + "] failed. Moving the zip file to temp storage - " + newZipFilename, null);
                File.Copy(zipFile, newZipFilename, overwrite: true);
            }

            // Deletion happens after success and failure alike when requested.
            if (deleteZipFileAfterValidation) File.Delete(zipFile);
            return !extractZipFailed;
        }

        /// <summary>
        /// Resets the flags of every WSUS update product of the given source in one service call.
        /// </summary>
        internal static void ResetAllWsusProductFlags(ICoreSettingsService coreSettingsService, Enums.PackageSource source)
        {
            var resetFlag = new ResetFlag(Enums.ProductType.WsusUpdate, source);
            coreSettingsService.ResetAllProductFlags(resetFlag); //Reset all products
        }

        /// <summary>
        /// Single-product reset; a package without a ProductId is left alone.
        /// </summary>
        internal static void ResetWsusProductFlags(ICoreSettingsService coreSettingsService, Package wsusUpdate, Enums.PackageSource source)
        {
            if (wsusUpdate.MatchingSearchPattern.ProductId != null)
            {
                var resetFlag = new ResetFlag((Guid)wsusUpdate.MatchingSearchPattern.ProductId, Enums.ProductType.WsusUpdate, source);
                coreSettingsService.ResetProductFlags(resetFlag); //Reset single product
            }
        }

        /// <summary>
        /// Resets the flags of every ConfigMgr app product of the given source in one service call.
        /// </summary>
        internal static void ResetAllConfigMgrProductFlags(ICoreSettingsService coreSettingsService, Enums.PackageSource source)
        {
            var resetFlag = new ResetFlag(Enums.ProductType.ConfigMgrApp, source);
            coreSettingsService.ResetAllProductFlags(resetFlag); //Reset all products
        }

        /// <summary>
        /// Single-product reset; a package without a ProductId is left alone.
        /// </summary>
        internal static void ResetConfigMgrProductFlags(ICoreSettingsService coreSettingsService, Package application, Enums.PackageSource source)
        {
            if (application.MatchingSearchPattern.ProductId != null)
            {
                var resetFlag = new ResetFlag((Guid)application.MatchingSearchPattern.ProductId, Enums.ProductType.ConfigMgrApp, source);
                coreSettingsService.ResetProductFlags(resetFlag); //Reset single product
            }
        }

        /// <summary>
        /// Writes a RepublishFlag for the product with all three booleans false and no tenant; a
        /// package without a ProductId is skipped.
        /// </summary>
        internal static void ResetConfigMgrRepublishProductFlag(ICoreSettingsService coreSettingsService, Package application, Enums.PackageSource source)
        {
            if (application.MatchingSearchPattern.ProductId != null)
            {
                var republishFlag = new RepublishFlag((Guid)application.MatchingSearchPattern.ProductId, Enums.ProductType.ConfigMgrApp, source, false, false, false, null);
                coreSettingsService.UpdateRepublishFlag(republishFlag); //Reset republish flag
            }
        }

        /// <summary>
        /// Writes a RecreateDetectionFlag set to false for the product, with no tenant; a package
        /// without a ProductId is skipped.
        /// </summary>
        internal static void ResetConfigMgrRecreateDetectionFlag(ICoreSettingsService coreSettingsService, Package application, Enums.PackageSource source)
        {
            if (application.MatchingSearchPattern.ProductId != null)
            {
                var recreateDetectionFlag = new RecreateDetectionFlag((Guid)application.MatchingSearchPattern.ProductId, Enums.ProductType.ConfigMgrApp, source, false);
                coreSettingsService.UpdateRecreateDetectionFlag(recreateDetectionFlag); //Reset recreate detection flag
            }
        }

        /// <summary>
        /// Same reset as for ConfigMgr, but the ResetFlag carries the tenant id.
        /// </summary>
        internal static void ResetAllIntuneAppProductFlags(ICoreSettingsService coreSettingsService, Enums.PackageSource source, Guid tenantId)
        {
            var resetFlag = new ResetFlag(Enums.ProductType.IntuneApp, source, tenantId);
            coreSettingsService.ResetAllProductFlags(resetFlag); //Reset all products
        }

        /// <summary>
        /// Same reset as for Intune apps, using the IntuneUpdate product type and the tenant id.
        /// </summary>
        internal static void ResetAllIntuneUpdateProductFlags(ICoreSettingsService coreSettingsService, Enums.PackageSource source, Guid tenantId)
        {
            var resetFlag = new ResetFlag(Enums.ProductType.IntuneUpdate, source, tenantId);
            coreSettingsService.ResetAllProductFlags(resetFlag); //Reset all products
        }

        /// <summary>
        /// Here source is an Intune object type that GetProductType maps to a product type; the
        /// package source passed on comes from intunePackage.Source.
        /// </summary>
        internal static void ResetIntuneRepublishProductFlag(ICoreSettingsService coreSettingsService, Package intunePackage, Enums.IntuneObjectType source, Guid tenantId)
        {
            if (intunePackage.MatchingSearchPattern.ProductId != null)
            {
                var republishFlag = new RepublishFlag((Guid)intunePackage.MatchingSearchPattern.ProductId, GetProductType(source), intunePackage.Source, false, false, false, tenantId);
                coreSettingsService.UpdateRepublishFlag(republishFlag); //Reset republish flag
            }
        }

        /// <summary>
        /// Same mapping as the republish reset, writing a RecreateDetectionFlag set to false for
        /// the tenant.
        /// </summary>
        internal static void ResetIntuneRecreateDetectionFlag(ICoreSettingsService coreSettingsService, Package intunePackage, Enums.IntuneObjectType source, Guid tenantId)
        {
            if (intunePackage.MatchingSearchPattern.ProductId != null)
            {
                var recreateDetectionFlag = new RecreateDetectionFlag((Guid)intunePackage.MatchingSearchPattern.ProductId, GetProductType(source), intunePackage.Source, false, tenantId);
                coreSettingsService.UpdateRecreateDetectionFlag(recreateDetectionFlag); //Reset recreate detection flag
            }
        }

        /// <summary>
        /// Applications and custom applications map to IntuneApp, updates and custom updates map to
        /// IntuneUpdate, and anything else maps to Unknown.
        /// </summary>
        internal static Enums.ProductType GetProductType(Enums.IntuneObjectType objectType)
        {
            switch (objectType)
            {
                case Enums.IntuneObjectType.Application:
                case Enums.IntuneObjectType.CustomApplication:
                    return Enums.ProductType.IntuneApp;

                case Enums.IntuneObjectType.Update:
                case Enums.IntuneObjectType.CustomUpdate:
                    return Enums.ProductType.IntuneUpdate;

                default:
                    return Enums.ProductType.Unknown;
            }
        }
    }
}
