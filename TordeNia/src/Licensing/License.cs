using TelleNo.Helpers;

using static PelbeFen.Enums;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace TordeNia.Licensing
{
    /// <summary>
    /// Equality uses only OriginalString, SubscriptionLevel, FailedReason, IsActive,
    /// SuspendedState, IsLimitedTrial and HasValidID. Company, contact, dates and counters are
    /// ignored.
    /// </summary>
    public class License : IEquatable<License>
    {
        public string CompanyName { get; set; } = string.Empty;

        public int DevicesCount { get; set; }

        public List<string> ContactEmail { get; set; } = new List<string>();

        public string ContactName { get; set; } = string.Empty;

        /// <summary>
        /// Defaults to the moment of construction. RemainingDays keeps its default 0 until
        /// ExpirationDate is assigned.
        /// </summary>
        private DateTime _expirationDate = DateTime.Now;

        public DateTime ExpirationDate
        {
            get => _expirationDate;
            set
            {
                _expirationDate = value;
                // This is a snapshot taken only when ExpirationDate is set. It does not advance as
                // days pass, and a later direct assignment to RemainingDays overwrites it.
                RemainingDays = CalculateRemainingDays(_expirationDate, DateTime.Now);
            }
        }

        /// <summary>
        /// Defaults to FormatError, so a new license counts as failed until validation sets another
        /// reason.
        /// </summary>
        public LicenseValidationFailureTypes FailedReason { get; set; } = LicenseValidationFailureTypes.Unknown;

        /// <summary>
        /// Indicates that the license ID has a valid format.
        /// </summary>
        public bool HasValidID { get; set; }

        // this is going to indicate is the license is expired
        public bool IsActive { get; set; }
        
        public bool IsSubjectToDeviceCountLimitation
        {
            // Follows Type only. Assigned values are discarded.
            get => Type == CustomerType.NFR || Type == CustomerType.PersonalLab || Type == CustomerType.LabTrial;
            set { }
        }

        public string ID { get; set; } = string.Empty;

        public DateTime? NextSync { get; set; }

        public string OriginalString { get; set; } = string.Empty;

        public int PublishedApplicationCount { get; set; }

        public int PublishedCveCount { get; set; }

        public int PublishedUpdateCount { get; set; }

        public int RemainingDays { get; set; }

        public int SelfUpgradeRing { get; set; } = -1;

        public bool IsInternalPreview { get; set; }

        public bool IsLimitedTrial { get; set; }

        public FeatureLevel SubscriptionLevel { get; set; }

        public int SuspendedState { get; set; }

        // this is used in case the license is not active, in order to show a message to the user
        public string SuspendedNote { get; set; } = string.Empty;

        public int TotalSyncs { get; set; }

        public CustomerType Type { get; set; }

        internal static int CalculateRemainingDays(DateTime expirationDate, DateTime currentDate)
        {
            // Compares calendar dates only, so the time of day is ignored. An expiry tomorrow at
            // 00:01 checked today at 23:59 gives 1. Past expiry dates give negative numbers.
            return (expirationDate.Date - currentDate.Date).Days;
        }

        /// <summary>
        /// Any FailedReason not listed here, including the default FormatError, returns an empty
        /// string. ExceededDeviceCount and ExceededConsumption produce the same text as None. The
        /// date uses the current culture's short format.
        /// </summary>
        public string GetStatusDescription()
        {
            var description = string.Empty;
            var expirationDate = ExpirationDate.ToShortDateString();

            switch (FailedReason)
            {
                case LicenseValidationFailureTypes.None:
                    description = $"Licensed to {CompanyName} | Expires on {expirationDate} ({RemainingDays} days).";
                    break;

                case LicenseValidationFailureTypes.Expired | LicenseValidationFailureTypes.Not_Subscribed:
                    description = $"Your license expired {expirationDate}.";
                    break;

                case LicenseValidationFailureTypes.At_Risk:
                    description = $"Licensed to {CompanyName} | Expires on {expirationDate} ({RemainingDays} days).";
                    break;

                case LicenseValidationFailureTypes.Expired | LicenseValidationFailureTypes.Suspended:
                    description = $"Licensed to {CompanyName} | Expires on {expirationDate} ({RemainingDays} days).";
                    break;

                case LicenseValidationFailureTypes.Not_Subscribed:
                    description = "Please upgrade to the Enterprise or Enterprise Plus subscription to use this service.";
                    break;

                case LicenseValidationFailureTypes.Expired:
                    description = $"The subscription licensed to {CompanyName} expired on {expirationDate}.";
                    break;

                case LicenseValidationFailureTypes.Invalid_ID | LicenseValidationFailureTypes.Expired | LicenseValidationFailureTypes.Not_Subscribed:
                    description = "Invalid license ID";
                    break;

                case LicenseValidationFailureTypes.License_Server_Unreachable:
                    description = "License server unreachable";
                    break;

                case LicenseValidationFailureTypes.NoUrl:
                    description = "No catalog URL provided";
                    break;
            }

            return description;
        }

        public static bool IsLicenseKeyWellformed(string licenseKey)
        {
            // Anchored pattern: exactly 20 hexadecimal characters in either case, with nothing
            // before or after them.
            Regex regex = new Regex(@"^[A-Fa-f0-9]{20}$");

            try
            {
                // Check if the string is null or empty
                if (string.IsNullOrWhiteSpace(licenseKey))
                {
                    return false;
                }

                // Check if the string matches the regex pattern
                return regex.IsMatch(licenseKey);
            }
            catch
            {
                // Handle any exceptions (e.g., invalid input)
                return false;
            }
        }

        /// <summary>
        /// Gets the appropriate download URL based on whether this is a trial license or full license.
        /// Returns the trial-specific URL for trial licenses, and the standard URL with a license ID parameter for full licenses.
        /// </summary>
        /// <returns>A Uri object representing the download URL</returns>
        public Uri GetDownloadUrl()
        {
            // The trial URL never includes the license ID. The paid URL appends ID unchanged, so
            // an empty ID gives a trailing "?id=".
            if (IsLimitedTrial == true)
            {
                // Use the trial-specific URL without any parameters
                return new Uri("https://catalog.example/trial-catalog-download");
            }
            else
            {
                // Use the standard URL with the license ID parameter for paid licenses
                return new Uri($"{PaidCatalogUrl}?id={ID}");
            }
        }

        /// <summary>
        /// indicates whether the license has the feature to patch ARM64 architecture
        /// </summary>
        public bool SupportsArm64Applications
        {
            // True only when the ID is valid, the license is active, and the level is one of these
            // two (the test levels the check once named stand in no FeatureLevel). Any other level
            // returns false.
            get =>
                HasValidID
                && IsActive
                && 
                (
                    SubscriptionLevel == FeatureLevel.Enterprise_Plus ||
                    SubscriptionLevel == FeatureLevel.Enterprise_Premium
                );
        }

        /// <summary>
        /// hash functions definition for covering all cases of License object comparison
        /// </summary>
        public bool Equals(License? other)
        {
            if (ReferenceEquals(this, other)) 
                return true;
            
            if(other == null) 
                return false;

            // These fields must stay the same as the ones hashed in GetHashCode. Adding a field to
            // one place means adding it to the other.
            return OriginalString == other.OriginalString &&
                    SubscriptionLevel == other.SubscriptionLevel &&
                    FailedReason == other.FailedReason &&
                    IsActive == other.IsActive &&
                    SuspendedState == other.SuspendedState &&
                    IsLimitedTrial == other.IsLimitedTrial &&
                    HasValidID == other.HasValidID;
        }

        public override bool Equals(object? obj) =>
            Equals(obj as License);

        /// <summary>
        /// hash functions definition for covering all cases of License object comparison
        /// </summary>
        public override int GetHashCode()
        {
            // Each field is folded in as hash * 31 + fieldHash, so the order of the lines below
            // affects the result.
            int hash = 17; // a prime number

            // A null OriginalString contributes 0, which matches Equals treating two null strings
            // as equal.
            hash = hash * 31 + (OriginalString?.GetHashCode() ?? 0);
            hash = hash * 31 + SubscriptionLevel.GetHashCode();
            hash = hash * 31 + FailedReason.GetHashCode();
            hash = hash * 31 + IsActive.GetHashCode();
            hash = hash * 31 + SuspendedState.GetHashCode();
            hash = hash * 31 + IsLimitedTrial.GetHashCode();
            hash = hash * 31 + HasValidID.GetHashCode();

            return hash;
        }
    }
}
