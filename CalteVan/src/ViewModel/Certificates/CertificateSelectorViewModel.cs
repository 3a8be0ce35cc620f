using AlroRex.ConfigApi.Client.Interfaces;
using TordeNia;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View.Certificates;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;

namespace CalteVan.ViewModel.Certificates
{
    /// <summary>
    /// ViewModel for the certificate selector dialog.
    /// Allows users to browse and select certificates from the local store.
    /// </summary>
    public class CertificateSelectorViewModel : PickerDialogViewModelBase<CertificateItem>
    {
        #region Private Fields

        private readonly ISubFormFactory _subFormFactory;
        private readonly ICertificateClient _certificateClient;
        private readonly string _certType;

        #endregion Private Fields

        public override string FeatureUsageKey => "CertificateSelector";

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CertificateSelectorViewModel"/> class.
        /// </summary>
        /// <param name="certificates">The collection of certificates to display.</param>
        /// <param name="subFormFactory">The sub-form factory for opening certificate details.</param>
        /// <param name="certificateClient">The certificate client for API operations.</param>
        /// <param name="selectedThumbprint">The thumbprint of the currently selected certificate (optional).</param>
        /// <param name="selectedStoreName">The store name of the currently selected certificate (optional).</param>
        /// <param name="certType">The certificate type context for guidance hints (optional).</param>
        public CertificateSelectorViewModel(
            IEnumerable<Certificate> certificates,
            ISubFormFactory subFormFactory,
            ICertificateClient certificateClient,
            string selectedThumbprint = null,
            string selectedStoreName = null,
            string certType = null)
            : base(null)
        {
            // The certificates sequence is not null-checked; passing null fails in the foreach
            // below.
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _certificateClient = certificateClient ?? throw new ArgumentNullException(nameof(certificateClient));
            _certType = certType;

            // Configure dialog behavior
            MaxSelectionCount = 1; // Single selection only
            ShowCheckboxes = false; // Disable checkboxes for single-select
            WindowTitle = "Select a Certificate";
            // The taller height leaves room for the hint banner, which ShowCertTypeInfo shows only
            // when a cert type is given.
            WindowHeight = string.IsNullOrEmpty(_certType) ? 450 : 500; // Slightly taller to accommodate hint banner

            // Configure columns
            ColumnConfig.Columns.Add(new Column
            {
                Header = "Friendly Name",
                DataField = nameof(CertificateItem.FriendlyName),
                StartingWidth = 200
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Subject",
                DataField = nameof(CertificateItem.Subject),
                StartingWidth = 200
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Issued By",
                DataField = nameof(CertificateItem.Issuer),
                StartingWidth = 200
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Issue Date",
                DataField = nameof(CertificateItem.NotBefore),
                DataType = ColumnDataType.DateTime
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Expiration Date",
                DataField = nameof(CertificateItem.NotAfter),
                DataType = ColumnDataType.DateTime
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Store",
                DataField = nameof(CertificateItem.StoreName),
                DataType = ColumnDataType.Text,
                StartingWidth = 70
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Thumbprint",
                DataField = nameof(CertificateItem.Thumbprint),
                DataType = ColumnDataType.LongText,
                StartingWidth = 350
            });

            // Runs after every column is added, so the sizing takes all seven columns into
            // account.
            AutoSizeWidth(500, 1500, 50);

            // Populate items
            foreach (Certificate cert in certificates)
            {
                Items.Add(new CertificateItem(cert));
            }

            // Pre-select the certificate if a thumbprint is provided
            if (!string.IsNullOrEmpty(selectedThumbprint))
            {
                // The thumbprint match ignores case; the store is compared only when given, so
                // with no store name the first matching thumbprint in list order wins.
                CertificateItem itemToSelect = Items.FirstOrDefault(c =>
                    string.Equals(c.Thumbprint, selectedThumbprint, StringComparison.OrdinalIgnoreCase) &&
                    (string.IsNullOrEmpty(selectedStoreName) || string.Equals(c.StoreName, selectedStoreName, StringComparison.OrdinalIgnoreCase)));

                if (itemToSelect != null)
                {
                    // Setting IsSelected directly marks at most one item, in line with
                    // MaxSelectionCount of 1.
                    itemToSelect.IsSelected = true;
                }
            }

            // View certificate command - fully async
            ViewCertificateCommand = new DelegateCommand(
                async () => await OnViewCertificateAsync(),
                () => HasSelectedCertificate);

            // Double-click should open certificate details dialog - fully async
            DoubleClickCommand = new DelegateCommand(async () => await OnViewCertificateAsync());
        }

        #endregion Constructor

        /// <summary>
        /// Gets the currently selected certificate.
        /// </summary>
        public CertificateItem SelectedCertificate
        {
            // The result is computed on each read, so the view only sees a new value when
            // OnSelectionChanged raises these properties.
            get => Items.FirstOrDefault(i => i.IsSelected);
        }

        /// <summary>
        /// Gets a value indicating whether a certificate is selected.
        /// </summary>
        public bool HasSelectedCertificate => SelectedCertificate != null;

        /// <summary>
        /// Gets the certificate type context for guidance hints.
        /// </summary>
        public string CertType => _certType;

        /// <summary>
        /// Gets a value indicating whether the cert type hint banner should be shown.
        /// </summary>
        public bool ShowCertTypeInfo => !string.IsNullOrEmpty(_certType);

        #region Commands

        /// <summary>
        /// Gets the command to view certificate details.
        /// </summary>
        public ICommand ViewCertificateCommand { get; }

        /// <summary>
        /// Gets the command for double-click action.
        /// </summary>
        public ICommand DoubleClickCommand { get; }

        #endregion Commands

        #region Filter Implementation

        /// <summary>
        /// Checks whether a certificate item passes the current filter.
        /// </summary>
        /// <param name="item">The certificate item to check.</param>
        /// <returns>True if the item matches the filter; otherwise, false.</returns>
        protected override bool ItemFilterCheck(CertificateItem item)
        {
            // An empty or whitespace filter shows every item; otherwise the trimmed text is
            // matched as a case-insensitive substring.
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            string searchTerm = Filter.Trim();

            // A null field yields null, which fails the >= 0 test, so missing fields never match
            // and never throw.
            return (item.FriendlyName?.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0) ||
                   (item.Subject?.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0) ||
                   (item.Issuer?.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0) ||
                   (item.StoreName?.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0) ||
                   (item.Thumbprint?.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0);
        }

        #endregion Filter Implementation

        #region Validation

        /// <summary>
        /// Determines whether the OK action can be executed.
        /// </summary>
        /// <returns>True if the dialog can be accepted; otherwise, false.</returns>
        protected override bool CanExecuteOk()
        {
            // Requires a selection, so OK cannot return an empty result from the single-select
            // picker.
            return !IsLoading && HasSelectedCertificate;
        }

        #endregion Validation

        #region Selection Handling

        /// <inheritdoc/>
        protected override void OnSelectionChanged()
        {
            base.OnSelectionChanged();
            // SelectedCertificate and HasSelectedCertificate are computed, so they and the View
            // command's state are refreshed here on every selection change.
            RaisePropertyChanged(nameof(SelectedCertificate));
            RaisePropertyChanged(nameof(HasSelectedCertificate));
            (ViewCertificateCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        #endregion Selection Handling

        #region Commands Execution

        private async System.Threading.Tasks.Task OnViewCertificateAsync()
        {
            // The double-click command has no CanExecute guard, so this check covers a
            // double-click with nothing selected.
            if (SelectedCertificate == null)
            {
                return;
            }

            try
            {
                IsLoading = true;

                // Fetch certificate with validation status
                var certificateWithValidation = await _certificateClient.GetCertificateWithValidationAsync(
                    SelectedCertificate.Thumbprint,
                    SelectedCertificate.StoreName);

                // Cleared before the modal view opens so the selector does not stay in its loading
                // state while details are shown.
                IsLoading = false;

                if (certificateWithValidation != null)
                {
                    // Create and show the CertificateView using the factory - pass false for cert type hints so only view details
                    var certificateView = _subFormFactory.CreateCertificateView(certificateWithValidation, false, false);
                    certificateView.OwnedBy(this);
                    certificateView.ShowDialog();
                }
                else
                {
                    MessageDialogService.ShowError(
                        $"The certificate with thumbprint '{SelectedCertificate.Thumbprint}' was not found in the '{SelectedCertificate.StoreName}' store.",
                        "Certificate Not Found");
                }
            }
            catch (Exception ex)
            {
                IsLoading = false;
                MessageDialogService.ShowError(
                    $"An error occurred while viewing certificate: {ex.Message}",
                    "Error");
            }
        }

        #endregion Commands Execution
    }

    /// <summary>
    /// Represents a certificate item in the certificate selector dialog.
    /// </summary>
    public class CertificateItem : Wrapper.NotifyDataErrorInfoBase, Wrapper.Interfaces.ISelectable
    {
        private readonly Certificate _certificate;
        private bool _isSelected;

        /// <summary>
        /// Initializes a new instance of the <see cref="CertificateItem"/> class.
        /// </summary>
        /// <param name="certificate">The certificate model.</param>
        public CertificateItem(Certificate certificate)
        {
            _certificate = certificate ?? throw new ArgumentNullException(nameof(certificate));
        }

        /// <summary>
        /// Gets the unique identifier for this certificate item.
        /// </summary>
        public string Id => Thumbprint;

        /// <summary>
        /// Gets the friendly name of the certificate.
        /// </summary>
        public string FriendlyName => _certificate.FriendlyName;

        /// <summary>
        /// Gets the subject of the certificate.
        /// </summary>
        public string Subject => _certificate.Subject;

        /// <summary>
        /// Gets the issuer of the certificate.
        /// </summary>
        public string Issuer => _certificate.Issuer;

        /// <summary>
        /// Gets the "not before" date of the certificate.
        /// </summary>
        public DateTime NotBefore => _certificate.NotBefore;

        /// <summary>
        /// Gets the "not after" (expiration) date of the certificate.
        /// </summary>
        public DateTime NotAfter => _certificate.NotAfter;

        /// <summary>
        /// Gets the certificate store name.
        /// </summary>
        public string StoreName => _certificate.StoreName;

        /// <summary>
        /// Gets the thumbprint of the certificate.
        /// </summary>
        public string Thumbprint => _certificate.Thumbprint;

        /// <summary>
        /// Gets the underlying certificate model.
        /// </summary>
        public Certificate Certificate => _certificate;

        /// <summary>
        /// Gets or sets a value indicating whether this item is selected.
        /// </summary>
        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
    }
}
