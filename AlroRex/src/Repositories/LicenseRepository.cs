/*
 * Builds a License for the configured key and fetches per-license feature flags from a paid
 * catalog server, using one shared IDownloader. GetLicense reads the key from core settings. It
 * builds a license locally for trial or empty keys; otherwise it downloads a text reply,
 * SetLicenseInfo copies its key=value tokens onto the license, and CreateNewLicense derives the
 * FailedReason flags. GetFeatureFlags applies the same key checks and reads boolean properties
 * from a JSON reply. TestCatalogUrl calls GetLicense, downloads the catalog it points to into a
 * temporary file and checks the file's size. The key is kept in a static field that each querying
 * public method reloads before the private helpers read it.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using PelbeFen;
using CylaTra;
using TordeNia.Licensing;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace AlroRex.Repositories
{
    /// <summary>
    /// GetLicense and GetFeatureFlags catch and log every exception and return a fallback instead,
    /// a license marked Unknown or an empty sequence, so callers see failures only through those
    /// values and the log.
    /// </summary>
    public class LicenseRepository : ILicenseRepository
    {
        /// <summary>
        /// Static, so the key is shared by every instance; IsTrialCatalog and CreateNewLicense read
        /// it, which is why the querying methods reload it from settings before calling them.
        /// </summary>
        private static string                       _licenseKey;
        private readonly ICoreSettingsService       _coreSettingsService;
        private readonly IDownloader                _downloader;
        private readonly IFactory<IDownloader>      _downloaderFactory;
        private readonly VelverenLogger                 _licensingLogger;

        public LicenseRepository(IFactory<IDownloader> downloaderFactory, ICoreSettingsService coreSettingsService,
                                 ILoggerFactory loggerFactory)
        {
            _downloaderFactory      = downloaderFactory;
            // Created once here and reused for the license query, the feature-flag query and the
            // catalog test.
            _downloader             = _downloaderFactory.CreateInstance();
            _coreSettingsService    = coreSettingsService;
            _licensingLogger        = loggerFactory.CreateInstance("LicenseRepository");

            // Seeds the shared key at construction; the next GetLicense or GetFeatureFlags call
            // overwrites it from settings.
            _licenseKey = _coreSettingsService.GetCoreSettings().LicenseKey;
        }

        /// <summary>
        /// Takes the license from one of three sources: a local trial license, a local license for
        /// an empty key, or the server reply. It then logs preview and ring details. Any exception,
        /// such as a failed download, ends in the fallback after the catch block.
        /// </summary>
        public async Task<License> GetLicense()
        {
            try
            {
                _licensingLogger.LogInformation("Checking license validity...");

                // Settings are read on every call, so the static key and the UseTrialCatalog flag
                // match the current settings rather than those seen at construction.
                CoreSettings cSettings = _coreSettingsService.GetCoreSettings();
                _licenseKey = cSettings.LicenseKey;

                License license = null;

                // Check if the trial catalog is being used first. in which case we don't even need to check the server
                if (IsTrialCatalog() || cSettings.UseTrialCatalog)
                {
                    // No server text is passed, so nothing is downloaded. With a non-empty key
                    // this yields SubscriptionLevel Trial and FailedReason None. An empty key with
                    // UseTrialCatalog set still yields None and NoUrl, because CreateNewLicense
                    // checks the empty key first.
                    license = CreateNewLicense();
                    _licensingLogger.LogInformation("You are using the trial catalog.");
                }
                else if (string.IsNullOrEmpty(_licenseKey))
                {
                    // No license key provided.
                    // For now, we're considering this the same as limited trial access.
                    license = CreateNewLicense();
                    // CreateNewLicense sees the empty key and returns SubscriptionLevel None, with
                    // FailedReason NoUrl and an OriginalString that marks the missing value.
                    _licensingLogger.LogWarning("No catalog URL provided.");
                }
                else
                {
                    // Begin the license query.
                    string licenseRaw       = await QueryLicenseServer().ConfigureAwait(false);
                    // The reply is parsed inside CreateNewLicense. A reply with no subscription
                    // token leaves SubscriptionLevel None, so FailedReason gets at least
                    // Invalid_ID and Not_Subscribed.
                    license                 = CreateNewLicense(licenseRaw);

                    // HasValidID comes from the isvalid token; CompanyName stays unset if the
                    // reply had no company token.
                    _licensingLogger.LogDebug(license.HasValidID ? $"The subscription licensed to {license.CompanyName}" : "This license doesn't match with a valid customer ID.");
                }


                // When internal preview is set, the ring is not logged at all.
                if (license.IsInternalPreview)
                {
                    _licensingLogger.LogInformation("This license is marked for internal private preview");
                }
                else
                {
                    // -1 is the value SetLicenseInfo stores when the ring token cannot be parsed
                    // as an integer.
                    if (license.SelfUpgradeRing != -1)
                        _licensingLogger.LogInformation($"This license belongs to self-upgrade ring: {license.SelfUpgradeRing}");
                    else
                        _licensingLogger.LogInformation("This license doesn't belong to any self-upgrade ring");
                }

                return license;
            }
            catch (Exception ex)
            {
                // Logging is the only handling here; execution falls through to build the fallback
                // license.
                _licensingLogger.LogException("while checking the license validity, please verify proxy configurations and firewall settings.", ex);
            }

            // This point is reached only after an exception. It always returns a license marked
            // Unknown, never null.
            var license1 = CreateNewLicense(string.Empty);
            // Replaces whatever FailedReason CreateNewLicense computed for the empty text, such as
            // NoUrl for an empty key, so the result reflects the exception instead.
            license1.FailedReason = LicenseValidationFailureTypes.Unknown;
            return license1;
        }

        /// <summary>
        /// Runs the full license query again through GetLicense, then downloads the catalog it
        /// points to. GetDownloadUrl runs before the try, so an exception there reaches the caller;
        /// a failed download is logged and returns false.
        /// </summary>
        public async Task<bool> TestCatalogUrl()
        {
            License license = await GetLicense().ConfigureAwait(false);

            Uri downloadUrl = license.GetDownloadUrl();

            try
            {
                _licensingLogger.LogDebug($"Testing catalog URL: {downloadUrl}");

                // Both objects are disposed when the block exits, whether the return inside runs
                // or the download throws.
                using (new DisposableFolder())
                {
                    using (DisposableFile tempFile = new DisposableFile())
                    {
                        await _downloader.DownloadFileAsync(downloadUrl, tempFile.FullName)
                                         .ConfigureAwait(false);

                        var downloaded = new System.IO.FileInfo(tempFile.FullName);
                        // Worked cases: a 2,000,000-byte file passes for any license. A 500-byte
                        // file passes only for a limited trial or a Trial customer type. A file
                        // that does not exist always fails.
                        return downloaded.Exists && (downloaded.Length > 1048576 || license.IsLimitedTrial || license.Type == CustomerType.Trial);
                    }
                }
            }
            catch (Exception ex)
            {
                _licensingLogger.LogException($"while testing the catalog URL: {downloadUrl}", ex);
            }

            // Reached only after an exception in the try block.
            return false;
        }

        /// <summary>
        /// Applies the same trial and empty-key checks as GetLicense, but those cases return an
        /// empty sequence rather than a local result. No path returns null.
        /// </summary>
        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags()
        {
            try
            {
                _licensingLogger.LogInformation("Querying feature flags from license server...");

                CoreSettings coreSettings = _coreSettingsService.GetCoreSettings();
                _licenseKey = coreSettings.LicenseKey;

                // Each of the three conditions leads to the same empty result, so the order of the
                // checks does not change the outcome.
                if (string.IsNullOrEmpty(_licenseKey) || IsTrialCatalog() || coreSettings.UseTrialCatalog)
                {
                    _licensingLogger.LogInformation("Feature flags are not available for trial or empty license keys.");
                    return Enumerable.Empty<FeatureEnablementInfo>();
                }

                string raw = await QueryFeatureFlags().ConfigureAwait(false);

                return ParseFeatureFlags(raw);
            }
            catch (Exception ex)
            {
                _licensingLogger.LogException("while querying feature flags, please verify proxy configurations and firewall settings.", ex);
                return Enumerable.Empty<FeatureEnablementInfo>();
            }
        }

        /// <summary>
        /// Always completes synchronously with null; no fingerprint is computed.
        /// </summary>
        public Task<int?> GetLicenseFingerprint() => Task.FromResult<int?>(null);

        /// <summary>
        /// Compares the shared key, ignoring case, against two fixed marker values; a null key
        /// matches neither and gives false. The second marker is the same text that
        /// CreateNewLicense stores as OriginalString for trial licenses.
        /// </summary>
        private static bool IsTrialCatalog()
        {
            if (String.Compare(_licenseKey, "https://rallatix.com/trial-catalog-download", StringComparison.OrdinalIgnoreCase) == 0)
                return true;

            if (String.Compare(_licenseKey, "Limited Trial Mode Activated", StringComparison.OrdinalIgnoreCase) == 0)
                return true;

            return false;
        }

        private Uri GetCustomerLicenseUri()
        {
            // Puts the key in the id query value and adds a bare getalldetails flag to the paid
            // catalog address; GetFeatureFlagsUri differs only in that flag.
            return new Uri($"{Enums.PaidCatalogUrl}?id={_licenseKey}&getalldetails");
        }

        private Uri GetFeatureFlagsUri()
        {
            return new Uri($"{Enums.PaidCatalogUrl}?id={_licenseKey}&getfeatureflags");
        }

        /// <summary>
        /// Turns a JSON object reply into one entry per top-level boolean property, ignoring every
        /// other value type. For {"result":"Success","a":true,"b":"yes"} it yields only a=true.
        /// Blank, malformed or flag-less replies give an empty sequence, never null.
        /// </summary>
        private IEnumerable<FeatureEnablementInfo> ParseFeatureFlags(string json)
        {
            if (string.IsNullOrWhiteSpace(json))
            {
                _licensingLogger.LogWarning("Feature flags response was empty.");
                return Enumerable.Empty<FeatureEnablementInfo>();
            }

            JObject obj;
            try
            {
                // A reply that is valid JSON but not an object, such as an array, also throws a
                // JsonException subtype here and takes the warning path.
                obj = JObject.Parse(json);
            }
            catch (JsonException ex)
            {
                _licensingLogger.LogWarning($"Feature flags response was not valid JSON: {ex.Message}");
                return Enumerable.Empty<FeatureEnablementInfo>();
            }

            // p.Name becomes the flag name; nested objects, arrays, numbers and strings are
            // skipped rather than converted.
            List<FeatureEnablementInfo> flags = obj
                .Properties()
                .Where(p => p.Value is JValue v && v.Type == JTokenType.Boolean)
                .Select(p => new FeatureEnablementInfo(p.Name, p.Value.Value<bool>()))
                .ToList();

            if (flags.Count == 0)
            {
                // With no flags, a result of Success in any letter case is treated as an empty
                // configuration and logged as information; a missing or different result is logged
                // as a warning.
                string result = obj.Value<string>("result");
                if (string.Equals(result, "Success", StringComparison.OrdinalIgnoreCase))
                    _licensingLogger.LogInformation("No feature flags configured for this license.");
                else
                    _licensingLogger.LogWarning("Feature flags response contained no boolean entries.");
                return Enumerable.Empty<FeatureEnablementInfo>();
            }

            _licensingLogger.LogInformation($"Parsed {flags.Count} feature flag(s) from license server.");

            return flags;
        }

        private async Task<string> QueryFeatureFlags()
        {
            // Download exceptions are not caught here; GetFeatureFlags catches them.
            string response = await _downloader.DownloadStringAsync(GetFeatureFlagsUri()).ConfigureAwait(false);

            return response;
        }

        private async Task<string> QueryLicenseServer()
        {
            // Download exceptions are not caught here; the catch in GetLicense handles them.
            string response = await _downloader.DownloadStringAsync(GetCustomerLicenseUri()).ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Fills license properties from a reply made of key=value tokens separated by a br tag in
        /// any letter case. Each token is matched by the prefix it starts with. A repeated key
        /// overwrites the earlier value, and tokens matching no prefix are ignored.
        /// </summary>
        private void SetLicenseInfo(License license, string licenseInfo)
        {
            string prefix_subscription              = "subscription=";
            string prefix_company                   = "company=";
            string prefix_contact                   = "contact=";
            string prefix_email                     = "emails=";
            string prefix_devices                   = "devices=";
            string prefix_endDate                   = "enddate=";
            string prefix_isActive                  = "isactive=";
            string prefix_isValid                   = "isvalid=";
            string prefix_type                      = "type=";
            string prefix_isSuspended               = "issuspended=";
            string prefix_suspendedNote             = "suspended_note=";
            string prefix_nextSync                  = "nextsync=";
            string prefix_PublishedApplicationCount = "publishedapplications=";
            string prefix_PublishedUpdateCount      = "publishedupdates=";
            string prefix_PublishedCveCount         = "publishedcves=";
            string prefix_TotalSyncs                = "totalsyncs=";
            string prefix_SelfUpgradeRing           = "ring=";
            string prefix_IsInternalPreview         = "internalpreview=";

            try
            {
                //Since we don't have a JSON response, we split the license info and assign it appropriately.
                string[] parts = licenseInfo.Split(new[] { "<br>", "<BR>", "<Br>", "<bR>" }, StringSplitOptions.RemoveEmptyEntries);

                foreach (string section in parts)
                {
                    string token = "unknown";
                    // Each token has its own try, so a malformed value such as devices=abc is
                    // logged with its token name and the loop moves on instead of abandoning the
                    // remaining tokens.
                    try
                    {
                        if (section.StartsWith(prefix_subscription, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "subscription";
                            // Enum.Parse accepts a member name in exact case or a numeric value;
                            // anything else throws and is logged by the per-token catch.
                            license.SubscriptionLevel = (FeatureLevel)Enum.Parse(typeof(FeatureLevel), section.Substring(prefix_subscription.Length));
                        }
                        else if (section.StartsWith(prefix_company, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "company";
                            license.CompanyName = section.Substring(prefix_company.Length);
                        }
                        else if (section.StartsWith(prefix_contact, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "contact";
                            license.ContactName = section.Substring(prefix_contact.Length);
                        }
                        else if (section.StartsWith(prefix_email, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "emails";
                            // Cleared first so a repeated emails token replaces the list instead
                            // of appending to it; semicolons separate addresses and empty entries
                            // are dropped.
                            license.ContactEmail.Clear();
                            license.ContactEmail.AddRange(section.Substring(prefix_email.Length)
                                                                  .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
                        }
                        else if (section.StartsWith(prefix_devices, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "devices";
                            license.DevicesCount = int.Parse(section.Substring(prefix_devices.Length));
                        }
                        else if (section.StartsWith(prefix_endDate, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "enddate";
                            string endDateStr = section.Substring(prefix_endDate.Length);
                            // Reads a fixed layout: year from characters 0-3, month from 5-6 and
                            // day from 8-9, skipping whatever sits at 4 and 7. A shorter value
                            // throws and is logged.
                            license.ExpirationDate = new DateTime(int.Parse(endDateStr.Substring(0, 4)),
                                                                  int.Parse(endDateStr.Substring(5, 2)),
                                                                  int.Parse(endDateStr.Substring(8, 2)));
                        }
                        else if (section.StartsWith(prefix_isActive, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "isactive";
                            // Only the exact text 1 means true; any other value, including true or
                            // 1 with a trailing space, means false. The isvalid token follows the
                            // same rule.
                            license.IsActive = section.Substring(prefix_isActive.Length) == "1";
                        }
                        else if (section.StartsWith(prefix_isValid, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "isvalid";
                            license.HasValidID = section.Substring(prefix_isValid.Length) == "1";
                        }
                        else if (section.StartsWith(prefix_type, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "type";
                            license.Type = (CustomerType)Enum.Parse(typeof(CustomerType), section.Substring(prefix_type.Length));
                        }
                        else if (section.StartsWith(prefix_isSuspended, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "issuspended";
                            // CreateNewLicense checks this value later: 1 adds Suspended and 2
                            // adds At_Risk to FailedReason.
                            license.SuspendedState = Convert.ToInt32(section.Substring(prefix_isSuspended.Length));
                        }
                        else if (section.StartsWith(prefix_suspendedNote, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "suspended_note";
                            license.SuspendedNote = section.Substring(prefix_suspendedNote.Length);
                        }
                        else if (section.StartsWith(prefix_nextSync, StringComparison.InvariantCultureIgnoreCase)
                                 && !String.IsNullOrEmpty(section.Substring(prefix_nextSync.Length)))
                        {
                            token = "nextsync";
                            // An empty nextsync value fails the condition above and matches no
                            // later branch, so the token is skipped and NextSync keeps its
                            // previous value. DateTime.Parse uses the current culture.
                            license.NextSync = DateTime.Parse(section.Substring(prefix_nextSync.Length));
                        }
                        else if (section.StartsWith(prefix_PublishedApplicationCount, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "publishedapplications";
                            license.PublishedApplicationCount = int.Parse(section.Substring(prefix_PublishedApplicationCount.Length));
                        }
                        else if (section.StartsWith(prefix_PublishedUpdateCount, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "publishedupdates";
                            license.PublishedUpdateCount = int.Parse(section.Substring(prefix_PublishedUpdateCount.Length));
                        }
                        else if (section.StartsWith(prefix_PublishedCveCount, StringComparison.InvariantCulture))
                        {
                            token = "publishedcves";
                            license.PublishedCveCount = int.Parse(section.Substring(prefix_PublishedCveCount.Length));
                        }
                        else if (section.StartsWith(prefix_TotalSyncs, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "totalsyncs";
                            license.TotalSyncs = int.Parse(section.Substring(prefix_TotalSyncs.Length));
                        }
                        else if (section.StartsWith(prefix_SelfUpgradeRing, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "ring";
                            string raw = section.Substring(prefix_SelfUpgradeRing.Length);
                            // ring=3 stores 3; ring= or ring=abc store -1, with a warning that
                            // shows None for a blank value.
                            if (int.TryParse(raw, out int ring))
                            {
                                license.SelfUpgradeRing = ring;
                            }
                            else
                            {
                                if (string.IsNullOrWhiteSpace(raw))
                                    _licensingLogger.LogWarning("Invalid value for SelfUpgradeRing: None. Setting SelfUpgradeRing to default (-1)");
                                else
                                    _licensingLogger.LogWarning($"Invalid value for SelfUpgradeRing: {raw}. Setting SelfUpgradeRing to default (-1)");
                                license.SelfUpgradeRing = -1;
                            }
                        }
                        else if (section.StartsWith(prefix_IsInternalPreview, StringComparison.InvariantCultureIgnoreCase))
                        {
                            token = "internalpreview";
                            string raw = section.Substring(prefix_IsInternalPreview.Length);

                            if (int.TryParse(raw, out int internalPreview))
                            {
                                // Any nonzero integer counts as true, so internalpreview=2 sets
                                // the flag; a value that is not a number sets false and logs only
                                // a debug message.
                                license.IsInternalPreview = Convert.ToBoolean(internalPreview);
                            }
                            else
                            {
                                _licensingLogger.LogDebug($"Invalid value for InternalPreview: {raw}. Setting IsInternalPreview to false");
                                license.IsInternalPreview = false;
                            }
                        }
                    }
                    catch (Exception tokenEx)
                    {
                        _licensingLogger.LogException(
                            $"while processing license token '{token}' with value '{section}'. Continuing with remaining license data.",
                            tokenEx, "https://rallatix.com/troubleshooting-license-activation-issues.");
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached only for failures outside the per-token handler; tokens processed before
                // the failure keep their values.
                _licensingLogger.LogException("while checking the license validity, please verify proxy configurations and firewall settings.",
                                             ex,
                                             "https://rallatix.com/troubleshooting-license-activation-issues.");
            }
        }

        /// <summary>
        /// Builds a local license. For a non-empty key that is not a trial, it also parses
        /// licenseInfo and derives FailedReason; with no licenseInfo, the fields the reply would
        /// set keep their defaults.
        /// </summary>
        private License CreateNewLicense(string licenseInfo = null)
        {
            // Reads settings again rather than taking the caller's copy; the trial test is the
            // same one GetLicense uses.
            bool isLimitedTrial = IsTrialCatalog() || _coreSettingsService.GetCoreSettings().UseTrialCatalog;
            if (isLimitedTrial)
            {
                _licensingLogger.LogInformation("You are using the trial catalog.");
            }
            // In each ternary an empty key takes precedence over trial mode, so an empty key
            // always gives None, NoUrl and the missing-value text, even when UseTrialCatalog is
            // set.
            License license     = new License
            {
                SubscriptionLevel     = String.IsNullOrEmpty(_licenseKey) ? FeatureLevel.None : isLimitedTrial ? FeatureLevel.Trial : FeatureLevel.None,
                OriginalString       = String.IsNullOrEmpty(_licenseKey) ? "No catalog URL provided" : isLimitedTrial ? "Limited Trial Mode Activated" : _licenseKey,
                IsLimitedTrial       = isLimitedTrial,
                FailedReason         = String.IsNullOrEmpty(_licenseKey) ? LicenseValidationFailureTypes.NoUrl : isLimitedTrial ? LicenseValidationFailureTypes.None : LicenseValidationFailureTypes.Unknown,
            };

            // Only this path reaches SetLicenseInfo and the flag computation; trial and empty-key
            // licenses keep the values from the initializer above.
            if (!String.IsNullOrEmpty(_licenseKey) && !isLimitedTrial) // The trial license, we don't even bother
            {
                // Setting some defaults so we don't break everything

                if (License.IsLicenseKeyWellformed(_licenseKey))
                {
                    // A key that fails the well-formed check leaves ID at its default, but its
                    // reply is still parsed below.
                    license.ID = _licenseKey;
                }

                // Without server text, the validation below runs on defaults alone: None and
                // an inactive license.
                if (!string.IsNullOrEmpty(licenseInfo))
                {
                    SetLicenseInfo(license, licenseInfo);
                }

                // License validation errors based on BAD server response
                license.FailedReason = (license.SubscriptionLevel == FeatureLevel.None ? LicenseValidationFailureTypes.Invalid_ID : LicenseValidationFailureTypes.None)
                                       | ((license.SubscriptionLevel == FeatureLevel.Basic || license.SubscriptionLevel == FeatureLevel.None) ? LicenseValidationFailureTypes.Not_Subscribed : LicenseValidationFailureTypes.None)
                                       | (license.IsActive ? LicenseValidationFailureTypes.None : LicenseValidationFailureTypes.Expired)
                                       | (license.SuspendedState == 2 ? LicenseValidationFailureTypes.At_Risk : 0)
                                       | (license.SuspendedState == 1 ? LicenseValidationFailureTypes.Suspended : LicenseValidationFailureTypes.None);
            }

            // The flags combine: a reply with subscription=Basic, isactive=0 and issuspended=2
            // gives Not_Subscribed, Expired and At_Risk. An active, unsuspended license at any
            // level other than None or Basic gives None.
            return license;
        }
    }
}
