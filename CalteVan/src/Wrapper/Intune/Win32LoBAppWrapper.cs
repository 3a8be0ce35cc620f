/*
 * Wraps a Win32LoBApp model for a selectable grid and CSV export. Model fields are read and
 * written by name through GetValue and SetValue. Ten device and user install counts are kept as
 * strings in wrapper fields rather than in the model. These start at "n/a" and are filled in
 * together by ApplyInstallationStatus, and each has an int? companion that is used for sorting.
 * Status, classification, update and custom flags are computed from IsAssigned and Notes.
 * CanExtractPackage is worked out from the tooltip text, which UpdateExtractPackageTooltip
 * replaces. CsvHelperAttribute gives each exported column an order and header, or excludes the
 * property.
 */
using System;
using TelleNo.Helpers;
using TordeNia.Intune;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.Intune
{
    public class Win32LoBAppWrapper : ModelWrapper<Win32LoBApp>, ISelectable
    {
        /// <summary>
        /// Text shown for every install count when no status has been applied. ParseCount turns it
        /// into null.
        /// </summary>
        public const string NoStatusValue = "n/a";

        #region Constructors

        /// <summary>
        /// The initial tooltip contains the phrase that CanExtractPackage looks for, so extraction
        /// reads as unavailable until UpdateExtractPackageTooltip supplies other text.
        /// </summary>
        public Win32LoBAppWrapper(Win32LoBApp model) : base(model)
        {
            _extractPackageTooltip = "No encryption info found. See the documentation for more info.";
        }

        #endregion

        #region Public Properties

        [CsvHelperAttribute(Order = 1, HeaderName = "App Id")]
        public string Id
        {
            get { return GetValue<string>("id"); }
            set { SetValue(value, "id"); }
        }

        [CsvHelperAttribute(Order = 2, HeaderName = "Name")]
        public string DisplayName
        {
            // A null model name is shown as "Unknown", but the setter stores the value as given,
            // including null.
            get { return GetValue<string>("displayName") ?? "Unknown"; }
            set { SetValue(value, "displayName"); }
        }

        [CsvHelperAttribute(Order = 3, HeaderName = "Description")]
        public string Description
        {
            get { return GetValue<string>("description"); }
            set { SetValue(value, "description"); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public string StatusText => IsAssigned ? "Published" : "Available";

        [CsvHelperAttribute(Exclude = true)]
        public string StatusColor => StatusText == "Published" ? "Green" : "Gray";

        [CsvHelperAttribute(Order = 5, HeaderName = "Publisher")]
        public string Publisher
        {
            get { return GetValue<string>("publisher"); }
            set { SetValue(value, "publisher"); }
        }

        [CsvHelperAttribute(Order = 6, HeaderName = "Device Installs")]
        public string InstalledDeviceCount
        {
            get { return _installedDeviceCount; }
            set { SetProperty(ref _installedDeviceCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? InstalledDeviceCountSortValue => ParseCount(InstalledDeviceCount);

        [CsvHelperAttribute(Order = 7, HeaderName = "Device Failed")]
        public string FailedDeviceCount
        {
            get { return _failedDeviceCount; }
            set { SetProperty(ref _failedDeviceCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? FailedDeviceCountSortValue => ParseCount(FailedDeviceCount);

        [CsvHelperAttribute(Order = 8, HeaderName = "Device Install Pending")]
        public string PendingInstallDeviceCount
        {
            get { return _pendingInstallDeviceCount; }
            set { SetProperty(ref _pendingInstallDeviceCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? PendingInstallDeviceCountSortValue => ParseCount(PendingInstallDeviceCount);

        [CsvHelperAttribute(Order = 9, HeaderName = "Device N/A")]
        public string NotApplicableDeviceCount
        {
            get { return _notApplicableDeviceCount; }
            set { SetProperty(ref _notApplicableDeviceCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? NotApplicableDeviceCountSortValue => ParseCount(NotApplicableDeviceCount);

        [CsvHelperAttribute(Order = 10, HeaderName = "Device Not Installed")]
        public string NotInstalledDeviceCount
        {
            get { return _notInstalledDeviceCount; }
            set { SetProperty(ref _notInstalledDeviceCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? NotInstalledDeviceCountSortValue => ParseCount(NotInstalledDeviceCount);

        [CsvHelperAttribute(Order = 11, HeaderName = "User Failed")]
        public string FailedUserCount
        {
            get { return _failedUserCount; }
            set { SetProperty(ref _failedUserCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? FailedUserCountSortValue => ParseCount(FailedUserCount);

        [CsvHelperAttribute(Order = 12, HeaderName = "User Installs")]
        public string InstalledUserCount
        {
            get { return _installedUserCount; }
            set { SetProperty(ref _installedUserCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? InstalledUserCountSortValue => ParseCount(InstalledUserCount);

        [CsvHelperAttribute(Order = 13, HeaderName = "User Install Pending")]
        public string PendingInstallUserCount
        {
            get { return _pendingInstallUserCount; }
            set { SetProperty(ref _pendingInstallUserCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? PendingInstallUserCountSortValue => ParseCount(PendingInstallUserCount);

        [CsvHelperAttribute(Order = 14, HeaderName = "User N/A")]
        public string NotApplicableUserCount
        {
            get { return _notApplicableUserCount; }
            set { SetProperty(ref _notApplicableUserCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? NotApplicableUserCountSortValue => ParseCount(NotApplicableUserCount);

        [CsvHelperAttribute(Order = 15, HeaderName = "User Not Installed")]
        public string NotInstalledUserCount
        {
            get { return _notInstalledUserCount; }
            set { SetProperty(ref _notInstalledUserCount, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public int? NotInstalledUserCountSortValue => ParseCount(NotInstalledUserCount);

        [CsvHelperAttribute(Order = 16, HeaderName = "Classification")]
        public string Classification => IsUpdate ? "Updates" : "Applications";

        [CsvHelperAttribute(Order = 17, HeaderName = "Created")]
        public DateTime CreatedDateTime
        {
            get { return GetValue<DateTime>("createdDateTime"); }
            set { SetValue(value, "createdDateTime"); }
        }

        [CsvHelperAttribute(Order = 18, HeaderName = "Modified")]
        public DateTime LastModifiedDateTime
        {
            get { return GetValue<DateTime>("lastModifiedDateTime"); }
            set { SetValue(value, "lastModifiedDateTime"); }
        }

        [CsvHelperAttribute(Order = 19, HeaderName = "Assigned")]
        public bool IsAssigned
        {
            get { return GetValue<bool>("isAssigned"); }
            set
            {
                SetValue(value, "isAssigned");
                if (value)
                {
                    RaisePropertyChanged(nameof(StatusText));
                    RaisePropertyChanged(nameof(StatusColor));
                }
            }
        }

        [CsvHelperAttribute(Order = 20, HeaderName = "Update")]
        public bool IsUpdate => !string.IsNullOrEmpty(Notes) && (Notes.ToLower().Contains("pmpupdateid:") || Notes.ToLower().Contains("pmpcustomupdateid:"));

        [CsvHelperAttribute(Order = 21, HeaderName = "Custom")]
        public bool IsCustom => !string.IsNullOrEmpty(Notes) && (Notes.ToLower().Contains("pmpcustomappid:") || Notes.ToLower().Contains("pmpcustomupdateid:"));

        [CsvHelperAttribute(Order = 22, HeaderName = "Notes")]
        public string Notes
        {
            get { return GetValue<string>("notes"); }
            set { SetValue(value, "notes"); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public bool IsDeployedThroughCloud
        {
            get { return _isDeployedThroughCloud; }
            set { SetProperty(ref _isDeployedThroughCloud, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public MimeContent LargeIcon
        {
            get { return GetValue<MimeContent>("largeIcon"); }
            set { SetValue(value, "largeIcon"); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public bool IsSelected
        {
            get { return _isSelected; }
            set { SetProperty(ref _isSelected, value); }
        }

        [CsvHelperAttribute(Exclude = true)]
        public string ExtractPackageTooltip
        {
            get { return _extractPackageTooltip; }
            set
            {
                SetProperty(ref _extractPackageTooltip, value);
            }
        }

        #endregion

        #region Public Methods

        public void ApplyInstallationStatus(AppInstallationStatusItem status)
        {
            if (status == null)
            {
                InstalledDeviceCount = NoStatusValue;
                FailedDeviceCount = NoStatusValue;
                PendingInstallDeviceCount = NoStatusValue;
                NotApplicableDeviceCount = NoStatusValue;
                NotInstalledDeviceCount = NoStatusValue;
                FailedUserCount = NoStatusValue;
                InstalledUserCount = NoStatusValue;
                PendingInstallUserCount = NoStatusValue;
                NotApplicableUserCount = NoStatusValue;
                NotInstalledUserCount = NoStatusValue;
                return;
            }

            InstalledDeviceCount = status.InstalledDeviceCount.ToString();
            FailedDeviceCount = status.FailedDeviceCount.ToString();
            PendingInstallDeviceCount = status.PendingInstallDeviceCount.ToString();
            NotApplicableDeviceCount = status.NotApplicableDeviceCount.ToString();
            NotInstalledDeviceCount = status.NotInstalledDeviceCount.ToString();
            FailedUserCount = status.FailedUserCount.ToString();
            InstalledUserCount = status.InstalledUserCount.ToString();
            PendingInstallUserCount = status.PendingInstallUserCount.ToString();
            NotApplicableUserCount = status.NotApplicableUserCount.ToString();
            NotInstalledUserCount = status.NotInstalledUserCount.ToString();
        }

        private static int? ParseCount(string value)
        {
            return int.TryParse(value, out var count) ? count : (int?)null;
        }

        public void UpdateExtractPackageTooltip(string tooltip)
        {
            ExtractPackageTooltip = tooltip;
            RaisePropertyChanged(nameof(CanExtractPackage));
        }

        [CsvHelperAttribute(Exclude = true)]
        public bool CanExtractPackage => !ExtractPackageTooltip.Contains("No encryption info found");
        #endregion

        #region Private Fields

        private bool _isSelected;
        private bool _isDeployedThroughCloud;
        private string _extractPackageTooltip;

        /// <summary>
        /// Each count starts at NoStatusValue, so before any status is applied the grid shows "n/a"
        /// and the sort value is null.
        /// </summary>
        private string _installedDeviceCount = NoStatusValue;
        private string _failedDeviceCount = NoStatusValue;
        private string _pendingInstallDeviceCount = NoStatusValue;
        private string _notApplicableDeviceCount = NoStatusValue;
        private string _notInstalledDeviceCount = NoStatusValue;
        private string _failedUserCount = NoStatusValue;
        private string _installedUserCount = NoStatusValue;
        private string _pendingInstallUserCount = NoStatusValue;
        private string _notApplicableUserCount = NoStatusValue;
        private string _notInstalledUserCount = NoStatusValue;

        #endregion
    }
}
