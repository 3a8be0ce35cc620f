/*
 * Holds the result of a license check. It is built either with no arguments as a trial license, or
 * from a license key plus the server's reply, whose '<br>'-separated name=value segments
 * SetLicenseInfo parses into properties. After parsing, the keyed constructor combines
 * SubscriptionLevel, IsActive and SuspendedState into the FailedReasons flag set.
 * GetStatusDescription turns that flag set into status text, and FeatureManager reads the level
 * together with HasValidID and IsActive. Static helpers recognise the trial markers, well-formed
 * 20-hex-digit keys and known catalog URL prefixes, and build the per-customer download address
 * from a key.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using PelbeFen;
using TallaLin.Interfaces;
using TallaLin.Implementations;
using VellaRix;

namespace SolreLin
{
    /// <summary>
    /// Provides data for a license validation check
    /// </summary>
    public class License
    {
        #region Public Fields

        public const string PRODUCTION_LICENSE_URL = "https://api.vendor.example/";
        public const string STAGING_LICENSE_URL = "https://licenseusage-staging.vendor.example/";
        /// <summary>
        /// IsTrialCatalog also accepts this as a trial marker, and GetDownloadUrl returns it for
        /// the PublishingProfessional level.
        /// </summary>
        public const string TRIAL_CATALOG_URL = "https://vendor.example/trial-catalog-download";
        /// <summary>
        /// The parameterless constructor stores this as OriginalString, and IsTrialCatalog
        /// recognises it, so passing it back into the keyed constructor also gives trial mode.
        /// </summary>
        public const string TRIAL_MODE_ACTIVATED = "Limited Trial Mode Activated";

        #endregion Public Fields

        #region Public Properties

        public string ContactName { get; private set; } = string.Empty;

        public string CompanyName { get; private set; } = string.Empty;

        /// <summary>
        /// Each emails= segment replaces the list; the entries are its semicolon-separated parts,
        /// with empty parts dropped.
        /// </summary>
        public List<string> ContactEmail { get; private set; } = new List<string>();

        /// <summary>
        /// Starts as Unknown, but every constructor path overwrites it with None, NoUrl or the
        /// computed combination.
        /// </summary>
        public License.FailedReasons FailedReason { get; private set; } = FailedReasons.Unknown;

        /// <summary>
        /// Stays empty unless the key passes IsLicenseKeyWellformed.
        /// </summary>
        public string ID { get; private set; } = string.Empty;

        /// <summary>
        /// Stays -1 until the server reply carries a ring= segment.
        /// </summary>
        public int SelfUpgradeRing { get; set; } = -1;

        public string SuspendedNote { get; set; } = string.Empty;

        /// <summary>
        /// Holds the key exactly as passed in, or the trial-mode text for a trial license, so it is
        /// the raw input rather than the validated ID.
        /// </summary>
        public string OriginalString { get; private set; } = string.Empty;

        #endregion Public Properties

        #region Public Constructors

        /// <summary>
        /// Trial license: the level is PublishingProfessional with no failure reason, while
        /// HasValidID and IsActive stay false. FeatureManager therefore grants only the checks that
        /// test PublishingProfessional before validity.
        /// </summary>
        public License()
        {
            this.OriginalString = TRIAL_MODE_ACTIVATED;
            this.SubscriptionLevel = Enums.FeatureLevel.PublishingProfessional;
            this.FailedReason = FailedReasons.None;
        }

        /// <summary>
        /// Failure flags are computed after parsing. With no reply, SubscriptionLevel stays Unknown
        /// and IsActive stays false, giving Invalid_ID|Expired|Not_Subscribed = 1|2|4 = 7, which
        /// GetStatusDescription shows as Invalid license ID. An active Professional reply with
        /// issuspended=2 gives At_Risk = 64 alone. PublishingNone adds only Not_Subscribed, and
        /// SuspendedState 1 adds Suspended.
        /// </summary>
        public License(string licenseKey, string licenseInfo)
        {
            this.OriginalString = licenseKey;

            if (string.IsNullOrEmpty(licenseKey))
            {
                // Returning here sets NoUrl as the only reason and skips the combined flag logic,
                // so Invalid_ID and Expired are not added.
                this.SubscriptionLevel = Enums.FeatureLevel.Unknown;
                this.FailedReason = FailedReasons.NoUrl;
                return;
            }
            // trial mode activated here
            if (License.IsTrialCatalog(licenseKey))
            {
                // Trial keys return before licenseInfo is read, so any server details passed with
                // them are ignored.
                this.SubscriptionLevel = Enums.FeatureLevel.PublishingProfessional;
                this.FailedReason = FailedReasons.None;
                return;
            }
            // A key of any other shape still has its info parsed and its flags computed, but ID
            // stays empty.
            if (License.IsLicenseKeyWellformed(licenseKey))
                this.ID = licenseKey; // well-formedness checked

            // set additional subscription info
            if (!string.IsNullOrEmpty(licenseInfo))
                this.SetLicenseInfo(licenseInfo);

            // compound fail code
            this.FailedReason = (FailedReasons.None
                | (this.SubscriptionLevel == Enums.FeatureLevel.Unknown ? FailedReasons.Invalid_ID : FailedReasons.None)
                    | (this.SubscriptionLevel == Enums.FeatureLevel.Unknown || this.SubscriptionLevel == Enums.FeatureLevel.PublishingNone
                    ? FailedReasons.Not_Subscribed : FailedReasons.None)
                        | (this.IsActive ? FailedReasons.None : FailedReasons.Expired)
                        | (this.SuspendedState == 2 ? FailedReasons.At_Risk : FailedReasons.None)
                        | (this.SuspendedState == 1 ? FailedReasons.Suspended : FailedReasons.None));
        }

        #endregion Public Constructors

        #region Public Enums

        /// <summary>
        /// Read from the type= segment with Enum.Parse, so either a member name or its number is
        /// accepted.
        /// </summary>
        public enum CustomerType
        {
            None = 0,
            Customer = 1,
            Demo = 2,
            Donation = 3,
            NFR = 4,
            Trial = 5,
            PersonalLab = 6,
            LabTrial = 7,
            CurrentCustomerTrial = 8,
        }

        /// <summary>
        /// Several reasons can be set at once, so GetStatusDescription must match exact
        /// combinations rather than single bits.
        /// </summary>
        [Flags]
        public enum FailedReasons
        {
            None = 0,
            Invalid_ID = 1,
            Expired = 2,
            Not_Subscribed = 4,
            License_Server_Unreachable = 8,
            NoUrl = 16,
            Unknown = 32,
            At_Risk = 64,
            Suspended = 128
        }

        #endregion Public Enums

        #region Private Fields

        /// <summary>
        /// Initialised to the construction time. If no enddate= segment arrives, ExpirationDate
        /// reports that moment while RemainingDays stays 0, because the initializer writes the
        /// field directly and bypasses the setter.
        /// </summary>
        private DateTime _expirationDate = DateTime.Now;

        #endregion Private Fields

        #region Public Properties

        /// <summary>
        /// returns the location where the paid SCUP catalog can be downloaded
        /// </summary>
        public static string PaidCatalogUrl { get { return License.LicenseBaseUri + "subscriber_download.php"; } }

        /// <summary>
        /// returns the base uri to the license service
        /// </summary>
        public static string LicenseBaseUri { get { return License.PRODUCTION_LICENSE_URL; } }

        /// <summary>
        /// gets or sets the number of devices assigned to this license
        /// </summary>
        public int DevicesCount { get; private set; }

        /// <summary>
        /// gets or sets the date and time the license expires
        /// </summary>
        public DateTime ExpirationDate
        {
            get { return _expirationDate; }
            private set
            {
                _expirationDate = value;
                // RemainingDays is refreshed only when this setter runs, so it is a snapshot taken
                // at parse time and does not count down afterwards. Math.Round rounds half to
                // even, so 10.6 days gives 11, 2.5 gives 2, and a past date gives a negative
                // count.
                this.RemainingDays = (int)Math.Round(Math.Round(_expirationDate.Subtract(DateTime.Now).TotalDays, 0));
            }
        }

        /// <summary>
        /// returns true if the license ID is valid
        /// </summary>
        public bool HasValidID { get; private set; }

        /// <summary>
        /// returns true if the license is active
        /// </summary>
        public bool IsActive { get; private set; }

        /// <summary>
        /// gets or sets a flag indicating whether this license is subject to a device count limitation
        /// </summary>
        public bool IsSubjectToDeviceCountLimitation
        {
            // Depends on Type alone; no device count is compared here.
            get => Type == CustomerType.NFR || Type == CustomerType.PersonalLab || Type == CustomerType.LabTrial;
        }

        /// <summary>
        /// returns the next sync's time as DateTime
        /// </summary>
        public DateTime? NextSync { get; private set; }

        /// <summary>
        /// returns the count of currently published application revisions
        /// </summary>
        public int PublishedApplicationCount { get; private set; } = 0;

        /// <summary>
        /// returns the count of currently published update revisions
        /// </summary>
        public int PublishedUpdateCount { get; private set; } = 0;

        /// <summary>
        /// returns the count of currently published CVEs
        /// </summary>
        public int PublishedCveCount { get; private set; } = 0;

        /// <summary>
        /// gets or sets the subscription level of the license
        /// </summary>
        public Enums.FeatureLevel SubscriptionLevel { get; private set; } = Enums.FeatureLevel.Unknown;

        /// <summary>
        /// gets or sets a flag indicating whether this license is suspended due to license violation
        /// </summary>
        public int SuspendedState { get; set; }

        /// <summary>
        /// returns the count of currently performed syncs
        /// </summary>
        public int TotalSyncs { get; set; }

        /// <summary>
        /// returns the remaining days
        /// </summary>
        public int RemainingDays { get; private set; } = 0;

        /// <summary>
        /// gets or sets the license type
        /// </summary>
        public CustomerType Type { get; private set; } = CustomerType.None;

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// PublishingProfessional, the level used by both trial paths, gets the fixed trial
        /// catalog. Every other level, including Unknown, gets the paid catalog with the ID
        /// appended, and that ID is empty when the key was not well-formed.
        /// </summary>
        public Uri GetDownloadUrl()
        {
            if (this.SubscriptionLevel != Enums.FeatureLevel.PublishingProfessional)
                return new Uri(License.PaidCatalogUrl + "?id=" + this.ID);
            else
                return new Uri(License.TRIAL_CATALOG_URL);
        }

        public string GetStatusDescription()
        {
            string text = string.Empty;
            string exDate = this.ExpirationDate.ToShortDateString();
            // The switch matches the exact flag value, so a combination without a case returns an
            // empty string. Examples are Unknown, and Invalid_ID|Not_Subscribed = 5 for an unknown
            // level whose reply still said isactive=1. Expired|Not_Subscribed comes from an
            // inactive PublishingNone level, while At_Risk and Expired|Suspended reuse the
            // licensed-to text.
            switch (this.FailedReason)
            {
                case FailedReasons.None:
                    text = string.Format("Licensed to {0} | Expires on {1} ({2} days).", this.CompanyName, exDate, this.RemainingDays);
                    break;

                case FailedReasons.Expired | FailedReasons.Not_Subscribed:
                    text = "Your license expired " + exDate + ".";
                    break;

                case FailedReasons.At_Risk:
                    text = string.Format("Licensed to {0} | Expires on {1} ({2} days).", this.CompanyName, exDate, this.RemainingDays);
                    break;

                case FailedReasons.Expired | FailedReasons.Suspended:
                    text = string.Format("Licensed to {0} | Expires on {1} ({2} days).", this.CompanyName, exDate, this.RemainingDays);
                    break;

                case FailedReasons.Not_Subscribed:
                    text = "Please upgrade to the Enterprise or Enterprise Plus subscription to use this service.";
                    break;

                case FailedReasons.Expired:
                    text = "The subscription licensed to " + this.CompanyName + " expired on " + exDate + ".";
                    break;

                case FailedReasons.Invalid_ID | FailedReasons.Expired | FailedReasons.Not_Subscribed:
                    text = "Invalid license ID";
                    break;

                case FailedReasons.License_Server_Unreachable:
                    text = "License server unreachable";
                    break;

                case FailedReasons.NoUrl:
                    text = "No catalog URL provided";
                    break;
            }
            return text;
        }

        public static bool IsLicenseKeyWellformed(string licenseKey)
        {
            try
            {
                if (String.IsNullOrWhiteSpace(licenseKey))
                    return false;

                // Requires exactly 20 hexadecimal digits in either case, so 19 or 21 digits, or
                // surrounding spaces, fail the anchored match.
                Regex rx = new Regex("^[A-Fa-f0-9]{20}$");
                return rx.IsMatch(licenseKey);
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Compares case-insensitively with either trial marker; a null key sorts before any
        /// string, so it returns false.
        /// </summary>
        public static bool IsTrialCatalog(string licenseKey)
        {
            if (String.Compare(licenseKey, TRIAL_CATALOG_URL, true) == 0)
                return true;
            if (String.Compare(licenseKey, TRIAL_MODE_ACTIVATED, true) == 0)
                return true;
            return false;
        }

        public static bool IsCatalogURL(string text)
        {
            if (string.IsNullOrWhiteSpace(text))
                return false;
            string[] urls = { "https://vendor.example/scupcatalog/apis/subscriber_download.php?id=", "https://api.vendor.example/subscriber_download.php?id=", "https://licenseusage-staging.vendor.example/subscriber_download.php?id=" };
            foreach (var item in urls)
            {
                if (text.StartsWith(item, StringComparison.InvariantCultureIgnoreCase))
                {
                    // Only the first matching prefix is considered. The remainder must be exactly
                    // 20 characters and a well-formed key; otherwise the loop breaks and the
                    // result is false, so a prefix followed by 21 characters is rejected.
                    if (text.Length == item.Length + 20)
                        return License.IsLicenseKeyWellformed(text.Substring(item.Length));
                    else
                        break;
                }
            }
            return false;
        }

        public static string GetCustomerCatalogUrl(string licenseKey)
        {
            // The key is not validated; any text, including an empty string, is appended after the
            // id parameter.
            return License.PaidCatalogUrl + "?id=" + licenseKey;
        }

        private static bool UseStaging()
        {
            try
            {
                // Any exception while reading the registry flag counts as not using staging.
                if (new VelverenServiceRegistry().IsValueExist("UseStagingLicenseServer"))
                {
                    Logger.Write("Publisher is configured to use the staging license server - https://licenseusage-staging.vendor.example/", Logger.Severity.Information);
                    return true;
                }
            }
            catch { return false; }
            return false;
        }

        /// <summary>
        /// Yields text such as Professional | None; a combination of reasons prints comma-separated
        /// names in bit order, such as Invalid_ID, Expired, Not_Subscribed.
        /// </summary>
        public override string ToString() => $"{this.SubscriptionLevel.ToString()} | {this.FailedReason.ToString()}";

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Segments are matched by prefix in a fixed order, and unknown segments are ignored. A
        /// repeated segment overwrites the earlier value. The isactive and isvalid values count as
        /// true only when the text is exactly 1. Any parse failure stops the loop, keeping the
        /// values set so far and leaving the rest at their defaults.
        /// </summary>
        private void SetLicenseInfo(string licenseInfo)
        {
            string sp_subscription = "subscription=";
            string sp_company = "company=";
            string sp_contact = "contact=";
            string sp_emails = "emails=";
            string sp_devices = "devices=";
            string sp_enddate = "enddate=";
            string sp_isactive = "isactive=";
            string sp_isvalid = "isvalid=";
            string sp_type = "type=";
            string sp_issuspended = "issuspended=";
            string sp_suspended_note = "suspended_note=";
            string sp_nextsync = "nextsync=";
            string sp_publishedapplications = "publishedapplications=";
            string sp_publishedupdates = "publishedupdates=";
            string sp_publishedcves = "publishedcves=";
            string sp_totalsyncs = "totalsyncs=";
            string sp_Ring = "ring=";
            try
            {
                // Splits on the four case spellings of <br> shown and drops empty segments.
                foreach (var item in licenseInfo.Split(new string[] { "<br>", "<BR>", "<Br>", "<bR>" }, StringSplitOptions.RemoveEmptyEntries))
                {
                    // Enum.Parse here is case-sensitive and also accepts numeric text. An
                    // undefined number becomes an unnamed level that no FeatureManager check
                    // matches.
                    if (item.StartsWith(sp_subscription, StringComparison.InvariantCultureIgnoreCase))
                        this.SubscriptionLevel = (Enums.FeatureLevel)Enum.Parse(typeof(Enums.FeatureLevel), item.Substring(sp_subscription.Length));
                    else if (item.StartsWith(sp_company, StringComparison.InvariantCultureIgnoreCase))
                        this.CompanyName = item.Substring(sp_company.Length);
                    else if (item.StartsWith(sp_contact, StringComparison.InvariantCultureIgnoreCase))
                        this.ContactName = item.Substring(sp_contact.Length);
                    else if (item.StartsWith(sp_emails, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Clearing first makes a repeated emails= segment replace the list instead
                        // of appending to it.
                        this.ContactEmail.Clear();
                        this.ContactEmail.AddRange(item.Substring(sp_emails.Length).Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
                    }
                    else if (item.StartsWith(sp_devices, StringComparison.InvariantCultureIgnoreCase))
                        this.DevicesCount = int.Parse(item.Substring(sp_devices.Length));
                    else if (item.StartsWith(sp_enddate, StringComparison.InvariantCultureIgnoreCase))
                    {
                        var z = item.Substring(sp_enddate.Length);
                        // Expects a four-digit year, then a two-digit month at position 5 and a
                        // two-digit day at position 8, with single separators in between. The time
                        // of day is midnight, so RemainingDays counts to the start of that day.
                        this.ExpirationDate = new DateTime(int.Parse(z.Substring(0, 4)), int.Parse(z.Substring(5, 2)), int.Parse(z.Substring(8, 2)));
                    }
                    else if (item.StartsWith(sp_isactive, StringComparison.InvariantCultureIgnoreCase))
                        this.IsActive = item.Substring(sp_isactive.Length) == "1";
                    else if (item.StartsWith(sp_isvalid, StringComparison.InvariantCultureIgnoreCase))
                        this.HasValidID = item.Substring(sp_isvalid.Length) == "1";
                    else if (item.StartsWith(sp_type, StringComparison.InvariantCultureIgnoreCase))
                        this.Type = (CustomerType)Enum.Parse(typeof(CustomerType), item.Substring(sp_type.Length));
                    else if (item.StartsWith(sp_issuspended, StringComparison.InvariantCultureIgnoreCase))
                        this.SuspendedState = Convert.ToInt32(item.Substring(sp_issuspended.Length));
                    else if (item.StartsWith(sp_suspended_note, StringComparison.InvariantCultureIgnoreCase))
                        this.SuspendedNote = item.Substring(sp_suspended_note.Length);
                    else if (item.StartsWith(sp_nextsync, StringComparison.InvariantCultureIgnoreCase) && !String.IsNullOrEmpty(item.Substring(sp_nextsync.Length)))
                        this.NextSync = DateTime.Parse(item.Substring(sp_nextsync.Length));
                    else if (item.StartsWith(sp_publishedapplications, StringComparison.InvariantCultureIgnoreCase))
                        this.PublishedApplicationCount = int.Parse(item.Substring(sp_publishedapplications.Length));
                    else if (item.StartsWith(sp_publishedupdates, StringComparison.InvariantCultureIgnoreCase))
                        this.PublishedUpdateCount = int.Parse(item.Substring(sp_publishedupdates.Length));
                    else if (item.StartsWith(sp_publishedcves, StringComparison.InvariantCulture))
                        this.PublishedCveCount = int.Parse(item.Substring(sp_publishedcves.Length));
                    else if (item.StartsWith(sp_totalsyncs, StringComparison.InvariantCultureIgnoreCase))
                        this.TotalSyncs = int.Parse(item.Substring(sp_totalsyncs.Length));
                    else if (item.StartsWith(sp_Ring, StringComparison.InvariantCultureIgnoreCase))
                        this.SelfUpgradeRing = int.Parse(item.Substring(sp_Ring.Length));
                }
            }
            catch (Exception e)
            {
                // The exception is only logged, not rethrown, so the constructor still computes
                // FailedReason from whatever was parsed before the failure.
                Logger.WriteException("while checking the license validity, please verify proxy configurations and firewall settings.", e, Logger.Severity.Errors, "https://vendor.example/troubleshooting-license-activation-issues.");
            }
        }

        #endregion Private Methods
    }
}
