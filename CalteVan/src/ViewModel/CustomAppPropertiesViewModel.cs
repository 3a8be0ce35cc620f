using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// A product's custom name, description and icon (ConfigMgr or Intune), or only its naming
    /// convention. The name fields take the tokens %VendorName%, %ProductName%, %Version% and
    /// %OriginalName%; a naming convention may have to hold one of them.
    /// </summary>
    public class CustomAppPropertiesViewModel : ViewModelBase
    {
        public const string VendorNameToken = "%VendorName%";
        public const string ProductNameToken = "%ProductName%";
        public const string VersionToken = "%Version%";
        public const string OriginalNameToken = "%OriginalName%";

        public static readonly IReadOnlyList<string> Tokens = new[] { VendorNameToken, ProductNameToken, VersionToken, OriginalNameToken };

        private static readonly string[] IconExtensions = { ".png", ".jpg", ".jpeg", ".bmp", ".ico" };

        private readonly bool _requireAtLeastOneToken;
        private readonly ProductType _productType;
        private readonly string _appId;
        private readonly IAdditionalContentClient _client;
        private string _customName = string.Empty;
        private string _customLocalizedName = string.Empty;
        private string _customDescription = string.Empty;
        private string _customIconPath = string.Empty;
        private string _namingConvention = string.Empty;

        public CustomAppPropertiesViewModel(
            CustomAppPropertiesMode mode,
            string targetName,
            IMessageDialogService messageDialogService,
            bool requireAtLeastOneToken,
            ProductType productType = ProductType.Unknown,
            string appId = null,
            IAdditionalContentClient client = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            Mode = mode;
            TargetName = targetName ?? string.Empty;
            MessageDialogService = messageDialogService;
            _requireAtLeastOneToken = requireAtLeastOneToken;
            _productType = productType;
            _appId = appId;
            _client = client;
            Title = mode == CustomAppPropertiesMode.NamingConventionOnly
                ? "Define naming convention for: " + TargetName
                : "Custom Icon and Properties";

            InsertTokenCommand = new DelegateCommand<string>(InsertToken, token => Tokens.Contains(token));
            BrowseIconCommand = new DelegateCommand(async () => await BrowseIconAsync(), () => !IsLoading);
            ClearIconCommand = new DelegateCommand(() => CustomIconPath = string.Empty, () => !string.IsNullOrEmpty(CustomIconPath));
            OkCommand = new DelegateCommand(() => DialogResult = true, () => !HasErrors);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public CustomAppPropertiesMode Mode { get; }

        public string TargetName { get; }

        public bool IsConfigMgr => Mode == CustomAppPropertiesMode.ConfigMgr;

        public bool IsIntune => Mode == CustomAppPropertiesMode.Intune;

        public bool ShowNamingConvention => Mode != CustomAppPropertiesMode.ConfigMgr;

        public bool ShowAppProperties => Mode != CustomAppPropertiesMode.NamingConventionOnly;

        public string CustomName { get => _customName; set => SetAndValidate(ref _customName, value, nameof(CustomName), "Custom name"); }

        public string CustomLocalizedName { get => _customLocalizedName; set => SetAndValidate(ref _customLocalizedName, value, nameof(CustomLocalizedName), "Localized name"); }

        public string CustomDescription { get => _customDescription; set => SetProperty(ref _customDescription, value ?? string.Empty); }

        /// <summary>The catalog's description, shown while no custom one is set.</summary>
        public string DefaultDescription { get; set; } = string.Empty;

        public string CustomIconPath
        {
            get => _customIconPath;
            set
            {
                if (SetProperty(ref _customIconPath, value ?? string.Empty))
                {
                    UpdateCommandStates(ClearIconCommand);
                }
            }
        }

        public string NamingConvention { get => _namingConvention; set => SetAndValidate(ref _namingConvention, value, nameof(NamingConvention), "Naming convention"); }

        /// <summary>The token button clicked last inserts its token at the end of this field.</summary>
        public string TokenTarget { get; set; } = nameof(NamingConvention);

        public ICommand InsertTokenCommand { get; }
        public ICommand BrowseIconCommand { get; }
        public ICommand ClearIconCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>
        /// The error of a name field: a token must be one of <see cref="Tokens"/>, and a naming
        /// convention that has to hold a token needs one; null when valid.
        /// </summary>
        public static string ValidateTokens(string text, bool requireToken)
        {
            if (string.IsNullOrWhiteSpace(text))
            {
                return null;
            }

            TelleNo.Helpers.TokenValidationResult result = TelleNo.Helpers.TokenValidator.Validate(text, Tokens);
            if (!result.IsValid)
            {
                return result.InvalidTokens.Length > 0
                    ? "Unknown token(s): " + string.Join(", ", result.InvalidTokens) + ". Use " + string.Join(", ", Tokens) + "."
                    : string.Join(" ", result.Issues);
            }

            return requireToken && !Tokens.Any(text.Contains)
                ? "The naming convention must contain at least one token: " + string.Join(", ", Tokens) + "."
                : null;
        }

        /// <summary>
        /// The error that keeps the edited names from being committed, checked anew, as a field
        /// that was never edited holds no validation entry; null when they may be committed.
        /// </summary>
        public string GetCommitValidationError()
            => ValidateTokens(NamingConvention, _requireAtLeastOneToken)
            ?? ValidateTokens(CustomName, false)
            ?? ValidateTokens(CustomLocalizedName, false);

        /// <summary>
        /// Writes the edited name, localized name, description and icon onto a ConfigMgr product.
        /// </summary>
        public void ApplyToConfigMgrProduct(TordeNia.Product product)
        {
            product.RightClickOptions.CustomName = CustomName;
            ApplyDisplayInfoToConfigMgrProduct(product);
        }

        /// <summary>
        /// Writes the edited localized name, description and icon onto a ConfigMgr product, leaving
        /// its name alone (a configuration keeps its own name).
        /// </summary>
        public void ApplyDisplayInfoToConfigMgrProduct(TordeNia.Product product)
        {
            product.DisplayInfoCollection[0].CustomLocalizedName = CustomLocalizedName;
            product.DisplayInfoCollection[0].CustomLocalizedDescription = CustomDescription;
            product.DisplayInfoCollection[0].CustomLocalizedIcon = CustomIconPath;
        }

        private void SetAndValidate(ref string storage, string value, string propertyName, string fieldName)
        {
            if (!SetProperty(ref storage, value ?? string.Empty, propertyName))
            {
                return;
            }

            bool requireToken = propertyName == nameof(NamingConvention) && _requireAtLeastOneToken;
            ValidateAndUpdateError("App Properties", fieldName, propertyName, fieldName, ValidateTokens(storage, requireToken), ValidationSeverity.Error);
            UpdateCommandStates(OkCommand);
        }

        private void InsertToken(string token)
        {
            switch (TokenTarget)
            {
                case nameof(CustomName):
                    CustomName += token;
                    break;
                case nameof(CustomLocalizedName):
                    CustomLocalizedName += token;
                    break;
                default:
                    NamingConvention += token;
                    break;
            }
        }

        /// <summary>
        /// Picks an icon; with the additional content repository it is uploaded there for this
        /// product, so that the service can read it.
        /// </summary>
        private async Task BrowseIconAsync()
        {
            var dialog = new OpenFileDialog { CheckFileExists = true, Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.ico" };
            if (dialog.ShowDialog() != true)
            {
                return;
            }

            if (!IconExtensions.Contains(Path.GetExtension(dialog.FileName), StringComparer.OrdinalIgnoreCase))
            {
                MessageDialogService?.ShowError("Choose a PNG, JPG, BMP or ICO image.", "Custom Icon");
                return;
            }

            if (_client == null || string.IsNullOrEmpty(_appId))
            {
                CustomIconPath = dialog.FileName;
                return;
            }

            IsLoading = true;
            try
            {
                AdditionalContentUploadResponse response = await ExecuteConfigApiCallAsync(
                    () => _client.UploadFileAsync(dialog.FileName, _productType.ToString(), _appId),
                    "uploading the icon", "Custom Icon").ConfigureAwait(true);
                if (response?.Success == true)
                {
                    CustomIconPath = response.FullPath;
                }
                else if (response != null)
                {
                    MessageDialogService?.ShowError(response.Message ?? "The icon could not be uploaded.", "Custom Icon");
                }
            }
            finally
            {
                IsLoading = false;
            }
        }
    }
}
