/*
 * Builds License objects from a license key, either as a fixed trial license, an unlicensed
 * placeholder, or by downloading the server's detail text and parsing it. GetLicense picks the
 * path from the key, QueryLicenseServer fetches text through the downloader chosen at
 * construction, CreateNewLicense seeds defaults and SetLicenseInfo overwrites fields line by line
 * before the failure flags are recomputed. GetLicenseAsync runs the same path on a background task
 * and delivers the result as a LicenseRetrievalCompleted event. Helpers check key and address
 * shapes, build download addresses and turn failure flags into a status message.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Licensing.Interfaces;
using AlroRex.Net;
using PelbeFen;
using TordeNia.Licensing;
using VellaRix;
using System.Threading.Tasks;

namespace AlroRex.Licensing
{
    public class LicenseFactory : ILicenseFactory
    {
        /// <summary>
        /// Used for every server query; set once by either constructor.
        /// </summary>
        private readonly IDownloader _downloader = null;
        /// <summary>
        /// Kept only by the factory-based constructor; the other constructor leaves it null.
        /// </summary>
        private readonly IFactory<IDownloader> _downloaderFactory = null;
        /// <summary>
        /// Receives the result of each background lookup started by GetLicenseAsync.
        /// </summary>
        private readonly IEventAggregator _eventAggregator = null;

        /// <summary>
        /// Creates one downloader up front and reuses it for all later queries.
        /// </summary>
        public LicenseFactory(IFactory<IDownloader> downloaderFactory, IEventAggregator eventAggregator)
        {
            _downloaderFactory = downloaderFactory;
            _downloader = _downloaderFactory.CreateInstance();
            _eventAggregator = eventAggregator;
        }

        public LicenseFactory(IDownloader downloader, IEventAggregator eventAggregator)
        {
            _downloader = downloader;
            _eventAggregator = eventAggregator;
        }

        /// <summary>
        /// Trial license with no ID; its OriginalString equals one of the texts IsTrialCatalog
        /// recognizes, so feeding that text back as a key produces another trial license.
        /// </summary>
        public License CreateNewLicense()
        {
            return new License()
            {
                OriginalString = "Limited Trial Mode Activated",
                SubscriptionLevel = Enums.FeatureLevel.TrialCatalog,
                FailedReason = Enums.LicenseValidationFailureTypes.None
            };
        }

        /// <summary>
        /// Seeds SubscriptionLevel and FailedReason from the key alone: an empty key gives
        /// Unlicensed with NoUrl, a trial key gives TrialCatalog with None, and any other key
        /// starts as Unlicensed with Unknown, which is replaced below.
        /// </summary>
        public License CreateNewLicense(string licenseKey, string licenseInfo)
        {
            License license = new License
            {
                SubscriptionLevel = string.IsNullOrEmpty(licenseKey) ? Enums.FeatureLevel.Unlicensed : IsTrialCatalog(licenseKey) ? Enums.FeatureLevel.TrialCatalog : Enums.FeatureLevel.Unlicensed,
                FailedReason = string.IsNullOrEmpty(licenseKey) ? Enums.LicenseValidationFailureTypes.NoUrl : IsTrialCatalog(licenseKey) ? Enums.LicenseValidationFailureTypes.None : Enums.LicenseValidationFailureTypes.Unknown
            };
            // Check if license ID is valid if the license was created with a url and not the trial url.
            if (!string.IsNullOrEmpty(licenseKey) && !IsTrialCatalog(licenseKey))
            {
                // The ID is stored only for a 20-hex-character key; a malformed key still has its
                // server data parsed but keeps no ID.
                if (IsLicenseKeyWellformed(licenseKey))
                    license.ID = licenseKey;
                // Server data may overwrite SubscriptionLevel, IsActive, SuspendedState and other
                // fields the flag calculation below reads, so parsing has to come first.
                if (!string.IsNullOrEmpty(licenseInfo))
                    SetLicenseInfo(licenseInfo, license);

                // FailedReason is rebuilt as a bitwise combination, replacing Unknown; when no
                // condition holds, no flag is set. Example: data saying Unlicensed with isactive=0
                // yields Invalid_ID | Not_Subscribed | Expired, which GetStatusDescription shows
                // as an invalid ID, while an active LowLevel license yields Not_Subscribed alone;
                // SuspendedState 1 adds Suspended and 2 adds At_Risk.
                license.FailedReason =
                    (license.SubscriptionLevel == Enums.FeatureLevel.Unlicensed ? Enums.LicenseValidationFailureTypes.Invalid_ID : 0) |
                    ((license.SubscriptionLevel == Enums.FeatureLevel.LowLevel || license.SubscriptionLevel == Enums.FeatureLevel.Unlicensed) ? Enums.LicenseValidationFailureTypes.Not_Subscribed : 0) |
                    (license.IsActive ? 0 : Enums.LicenseValidationFailureTypes.Expired) |
                    (license.SuspendedState == 2 ? Enums.LicenseValidationFailureTypes.At_Risk : 0) |
                    (license.SuspendedState == 1 ? Enums.LicenseValidationFailureTypes.Suspended : 0);
            }

            // Return the new license object
            return license;
        }

        /// <summary>
        /// Trial licenses always get the fixed trial address; others get the paid catalog address
        /// with the stored ID as query value, which interpolates as empty text when ID is null.
        /// </summary>
        public Uri GetDownloadUrl(License license)
        {
            if (license.SubscriptionLevel == Enums.FeatureLevel.TrialCatalog)
                return new Uri("https://catalog.example/trial-catalog-download");

            return new Uri($"{Enums.PaidCatalogUrl}?id={license.ID}");
        }

        /// <summary>
        /// Returns empty text for any FailedReason combination not listed, such as Expired |
        /// At_Risk.
        /// </summary>
        public string GetStatusDescription(License license)
        {
            string description = string.Empty;
            // Formatted with the current culture's short date pattern, and computed even for cases
            // that don't show it.
            string date = license.ExpirationDate.ToShortDateString();

            // Each case matches one exact flag combination rather than a single bit, so Expired
            // alone and Expired | Not_Subscribed produce different text.
            switch (license.FailedReason)
            {
                case Enums.LicenseValidationFailureTypes.None:
                    description = $"Licensed to {license.CompanyName} | Expires on {date} ({license.RemainingDays} days).";
                    break;
                case Enums.LicenseValidationFailureTypes.Expired | Enums.LicenseValidationFailureTypes.Not_Subscribed: // Subscription expired and not sufficient
                    description = $"Your license expired {date}.";
                    break;
                case Enums.LicenseValidationFailureTypes.At_Risk:
                    description = $"Licensed to {license.CompanyName} | Expires on {date} ({license.RemainingDays} days).";
                    break;
                case Enums.LicenseValidationFailureTypes.Suspended | Enums.LicenseValidationFailureTypes.Expired:
                    description = $"Licensed to {license.CompanyName} | Expires on {date} ({license.RemainingDays} days).";
                    break;
                case Enums.LicenseValidationFailureTypes.Not_Subscribed: // Subscription not sufficient
                    description = "Please upgrade to the Enterprise or Enterprise Plus subscription to use this service.";
                    break;
                case Enums.LicenseValidationFailureTypes.Expired: // Subscription expired
                    description = $"The subscription licensed to {license.CompanyName} expired on {date}.";
                    break;
                case Enums.LicenseValidationFailureTypes.Invalid_ID | Enums.LicenseValidationFailureTypes.Expired | Enums.LicenseValidationFailureTypes.Not_Subscribed: // Invalid catalog ID
                    description = "Invalid license ID";
                    break;
                case Enums.LicenseValidationFailureTypes.License_Server_Unreachable: // License server unreachable
                    description = "License server unreachable";
                    break;
                case Enums.LicenseValidationFailureTypes.NoUrl: // Empty catalog URL
                    description = "No catalog URL provided";
                    break;
            }

            return description;
        }

        /// <summary>
        /// Accepts exactly 20 hexadecimal characters in either letter case; e.g. twenty digits
        /// pass, while 19 or 21 characters or any letter past F fail, and blank input or a regex
        /// exception gives false.
        /// </summary>
        public bool IsLicenseKeyWellformed(string licenseKey)
        {
            try
            {
                if (String.IsNullOrWhiteSpace(licenseKey))
                    return false;

                Regex regex = new Regex(@"^[A-Fa-f0-9]{20}$");

                return regex.IsMatch(licenseKey);
            }
            catch { }

            return false;
        }

        /// <summary>
        /// Case-insensitive match against the trial download address or the trial license's
        /// OriginalString text; a null key compares unequal to both and gives false.
        /// </summary>
        public bool IsTrialCatalog(string licenseKey)
        {
            if (string.Compare(licenseKey, "https://catalog.example/trial-catalog-download", true) == 0 || string.Compare(licenseKey, "Limited Trial Mode Activated", true) == 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// True only for one of three known download prefixes, compared case-insensitively,
        /// followed by exactly 20 characters that pass IsLicenseKeyWellformed.
        /// </summary>
        public bool IsCatalogURL(string text)
        {
            if (string.IsNullOrWhiteSpace(text))
                return false;

            var prefixes = new[] { "https://catalog.example/scupcatalog/apis/subscriber_download.php?id=",
                                     "https://api.catalog.example/subscriber_download.php?id=",
                                     "https://licenseusage-staging.example/subscriber_download.php?id=" };

            // A prefix that matches with the wrong length does not end the search; the loop moves
            // on and finally returns false.
            foreach (var prefix in prefixes)
            {
                if (text.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase))
                {
                    // The exact length rejects trailing text, e.g. a prefix plus 20 hex characters
                    // plus an extra query parameter is refused.
                    if (text.Length == prefix.Length + 20)
                    {
                        string licenseId = text.Substring(prefix.Length);
                        // Test if any other characters are in the ID
                        return IsLicenseKeyWellformed(licenseId);
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Uses the PaidCatalogUrl that PelbeFen.Enums sets.
        /// </summary>
        public string GetCustomerCatalogUrl(string licenseKey)
        {
            // Unlike GetDownloadUrl, inserts the key exactly as given, without checking its form.
            return $"{Enums.PaidCatalogUrl}?id={licenseKey}";
        }

        /// <summary>
        /// Parses server text of name=value entries separated by &lt;br&gt; in any letter case and
        /// writes each recognized field onto the license; unknown names are ignored and fields not
        /// mentioned keep their earlier values.
        /// </summary>
        public void SetLicenseInfo(string licenseInfo, License license)
        {
            // Names are matched as line prefixes, so the value is everything after the matched
            // name, including any spaces.
            string subscriptionPrefix = "subscription=";
            string companyPrefix = "company=";
            string contactPrefix = "contact=";
            string emailsPrefix = "emails=";
            string devicesPrefix = "devices=";
            string endDatePrefix = "enddate=";
            string isActivePrefix = "isactive=";
            string isValidPrefix = "isvalid=";
            string typePrefix = "type=";
            string suspendedPrefix = "issuspended=";
            string suspendedNotePrefix = "suspended_note=";
            string nextsyncPrefix = "nextsync=";
            string publishedapplicationsPrefix = "publishedapplications=";
            string publishedupdatesPrefix = "publishedupdates=";
            string publishedcvesPrefix = "publishedcves=";
            string totalsyncsPrefix = "totalsyncs=";
            string ringPrefix = "ring=";
            string ipPrefix = "internalpreview=";

            try
            {
                // All four casings of the two-letter tag are listed because string.Split compares
                // ordinally; empty pieces from doubled separators are dropped, and a null
                // licenseInfo throws here into the outer handler.
                string[] lines = licenseInfo.Split(new[] { "<br>", "<BR>", "<Br>", "<bR>" }, StringSplitOptions.RemoveEmptyEntries);

                foreach (string line in lines)
                {
                    // Records which field is being parsed so the per-line error log can name the
                    // failing token.
                    string field = "unknown";

                    // Each line has its own handler, so one bad value is logged and skipped while
                    // later lines are still applied.
                    try
                    {
                        if (line.StartsWith(subscriptionPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "subscription";
                            // Enum.Parse is case-sensitive and throws for unknown names, leaving
                            // the previous level in place.
                            license.SubscriptionLevel = (Enums.FeatureLevel)Enum.Parse(typeof(Enums.FeatureLevel), line.Substring(subscriptionPrefix.Length));
                        }
                        else if (line.StartsWith(companyPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "company";
                            license.CompanyName = line.Substring(companyPrefix.Length);
                        }
                        else if (line.StartsWith(contactPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "contact";
                            license.ContactName = line.Substring(contactPrefix.Length);
                        }
                        else if (line.StartsWith(emailsPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "emails";
                            // The list is replaced rather than appended to, with
                            // semicolon-separated entries and empty ones dropped.
                            license.ContactEmail.Clear();
                            license.ContactEmail.AddRange(line.Substring(emailsPrefix.Length).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
                        }
                        else if (line.StartsWith(devicesPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "devices";
                            license.DevicesCount = int.Parse(line.Substring(devicesPrefix.Length));
                        }
                        else if (line.StartsWith(endDatePrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "enddate";
                            var str = line.Substring(endDatePrefix.Length);
                            // Reads a fixed layout: year from characters 0–3, month from 5–6 and
                            // day from 8–9, so any single-character separators work, but a shorter
                            // or differently ordered value throws and is logged.
                            license.ExpirationDate = new DateTime(int.Parse(str.Substring(0, 4)), int.Parse(str.Substring(5, 2)), int.Parse(str.Substring(8, 2)));
                        }
                        else if (line.StartsWith(isActivePrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "isactive";
                            // Only the exact text 1 counts as active; values such as true, or 1
                            // with a trailing space, give false.
                            license.IsActive = (line.Substring(isActivePrefix.Length) == "1");
                        }
                        else if (line.StartsWith(isValidPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "isvalid";
                            license.HasValidID = (line.Substring(isValidPrefix.Length) == "1");
                        }
                        else if (line.StartsWith(typePrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "type";
                            license.Type = (Enums.CustomerType)Enum.Parse(typeof(Enums.CustomerType), line.Substring(typePrefix.Length));
                        }
                        else if (line.StartsWith(suspendedPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "issuspended";
                            // Convert.ToInt32 throws on non-numeric text; the value drives the
                            // Suspended (1) and At_Risk (2) flags in CreateNewLicense.
                            license.SuspendedState = Convert.ToInt32(line.Substring(suspendedPrefix.Length));
                        }
                        else if (line.StartsWith(suspendedNotePrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "suspended_note";
                            license.SuspendedNote = line.Substring(suspendedNotePrefix.Length);
                        }
                        else if (line.StartsWith(nextsyncPrefix, StringComparison.InvariantCultureIgnoreCase) && !string.IsNullOrEmpty(line.Substring(nextsyncPrefix.Length)))
                        {
                            field = "nextsync";
                            // DateTime.Parse uses the current culture; an empty value never
                            // reaches here because the condition above skips it, leaving NextSync
                            // unchanged.
                            license.NextSync = DateTime.Parse(line.Substring(nextsyncPrefix.Length));
                        }
                        else if (line.StartsWith(publishedapplicationsPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "publishedapplications";
                            license.PublishedApplicationCount = int.Parse(line.Substring(publishedapplicationsPrefix.Length));
                        }
                        else if (line.StartsWith(publishedupdatesPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "publishedupdates";
                            license.PublishedUpdateCount = int.Parse(line.Substring(publishedupdatesPrefix.Length));
                        }
                        else if (line.StartsWith(publishedcvesPrefix, StringComparison.InvariantCulture))
                        {
                            field = "publishedcves";
                            license.PublishedCveCount = int.Parse(line.Substring(publishedcvesPrefix.Length));
                        }
                        else if (line.StartsWith(totalsyncsPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "totalsyncs";
                            license.TotalSyncs = int.Parse(line.Substring(totalsyncsPrefix.Length));
                        }
                        else if (line.StartsWith(ringPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "ring";
                            // handle unexpected 'null' value from API
                            if (int.TryParse(line.Substring(ringPrefix.Length), out var ring))
                            {
                                license.SelfUpgradeRing = ring;
                            }
                            else
                            {
                                // Non-numeric or empty values, such as a literal null from the
                                // server, fall back to -1 after a warning, with blank values
                                // logged as None.
                                if (string.IsNullOrWhiteSpace(line.Substring(ringPrefix.Length).Trim()))
                                {
                                    Logger.Write($"Invalid value for SelfUpgradeRing: {"None"}. Setting SelfUpgradeRing to default (-1)", Logger.Severity.Warning);
                                }
                                else
                                {
                                    Logger.Write($"Invalid value for SelfUpgradeRing: {line.Substring(ringPrefix.Length)}. Setting SelfUpgradeRing to default (-1)", Logger.Severity.Warning);
                                }

                                license.SelfUpgradeRing = -1;
                            }
                        }
                        else if (line.StartsWith(ipPrefix, StringComparison.InvariantCultureIgnoreCase))
                        {
                            field = "internalpreview";
                            if (int.TryParse(line.Substring(ipPrefix.Length), out var ip))
                            {
                                // Any non-zero integer maps to true, e.g. 2 gives true and 0 gives
                                // false.
                                license.IsInternalPreview = Convert.ToBoolean(ip);
                            }
                            else
                            {
                                Logger.Write($"Invalid value for InternalPreview: {line.Substring(ipPrefix.Length)}. Setting IsInternalPreview to false", Logger.Severity.Debug);
                                license.IsInternalPreview = false;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Logs the field name and the whole line, then continues with the next
                        // line.
                        Logger.WriteException($"Error processing license token '{field}' with value '{line}'. Continuing with remaining license data.", ex, Logger.Severity.Warning, "https://support.example/troubleshooting-license-activation-issues.");
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached only for failures outside the per-line handlers, such as a null
                // licenseInfo.
                Logger.WriteException("while checking the license validity, please verify proxy configurations and firewall settings.", ex, Logger.Severity.Errors, "https://support.example/troubleshooting-license-activation-issues.");
            }
        }

        /// <summary>
        /// Trial keys are tested before the empty check; an empty or null key yields an Unlicensed
        /// license with NoUrl, and any other key triggers a server query.
        /// </summary>
        public License GetLicense(string licenseKey)
        {
            try
            {
                Logger.Write("Checking license validity…", Logger.Severity.Information);
                License license = null;
                if (IsTrialCatalog(licenseKey))
                {
                    license = GetTrialLicense();
                    Logger.Write("You are using the trial catalog.", Logger.Severity.Information);
                }
                else if (string.IsNullOrEmpty(licenseKey))
                {
                    license = CreateNewLicense(string.Empty, null);
                    Logger.Write("No catalog URL provided.", Logger.Severity.Warning);
                }
                else
                {
                    // The server text is fetched before the license is built; a download failure
                    // skips straight to the catch below.
                    license = CreateNewLicense(licenseKey, QueryLicenseServer(licenseKey));
                    Logger.Write(license.HasValidID ? "The subscription licensed to " + license.CompanyName : "This license doesn't match with a valid customer ID.", Logger.Severity.Debug);
                }

                return license;
            }
            catch (Exception ex)
            {
                // The key is masked so only its last four characters reach the log.
                Logger.WriteException($"while checking the license validity, please verify proxy configurations and firewall settings. [{MaskLicenseKey(licenseKey)}]", ex, Logger.Severity.Errors, "https://support.example/troubleshooting-license-activation-issues");
                // Fallback for download or parsing failures: with no server data, a non-trial key
                // keeps SubscriptionLevel Unlicensed and FailedReason carries at least Invalid_ID
                // and Not_Subscribed.
                return CreateNewLicense(licenseKey, string.Empty);
            }
        }

        /// <summary>
        /// Returns at once; the lookup runs on a task started with Task.Factory.StartNew, and its
        /// result arrives only through the LicenseRetrievalCompleted event, which may be published
        /// on another thread.
        /// </summary>
        public void GetLicenseAsync(string licenseKey)
        {
            Logger.Write($"Checking license: {MaskLicenseKey(licenseKey)}", Logger.Severity.Debug);
            Task.Factory.StartNew(() =>
            {
                QueryLicenseInfoAsync(licenseKey);
            });
        }

        public License GetTrialLicense()
        {
            return CreateNewLicense();
        }

        /// <summary>
        /// GetLicense catches its own failures, so a license is published even when the lookup
        /// fails.
        /// </summary>
        private void QueryLicenseInfoAsync(string licenseKey)
        {
            License license = GetLicense(licenseKey);

            _eventAggregator.Publish(new LicenseRetrievalCompleted(license));
        }

        /// <summary>
        /// Requests the customer catalog address with getalldetails appended and returns the raw
        /// text for SetLicenseInfo; a key that makes an invalid Uri throws here.
        /// </summary>
        private string QueryLicenseServer(string licenseKey)
        {
            return _downloader.DownloadString(new Uri($"{GetCustomerCatalogUrl(licenseKey)}&getalldetails"));
        }

        /// <summary>
        /// Example: a 20-character key logs as **** followed by its last four characters, while
        /// keys of four characters or fewer are fully hidden.
        /// </summary>
        private static string MaskLicenseKey(string licenseKey)
        {
            if (string.IsNullOrEmpty(licenseKey) || licenseKey.Length <= 4)
                return "****";

            return "****" + licenseKey.Substring(licenseKey.Length - 4);
        }
    }
}
