using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using Microsoft.Win32;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// A product's scripts: the custom pre- and post-install scripts (and the uninstall ones where
    /// the product can be uninstalled), the additional files and folders packaged with it, and the
    /// catalog's recommended scripts, which can be declined. With the additional content repository
    /// a chosen file is uploaded there for the product, so that the service can read it.
    /// </summary>
    public class ManageScriptsViewModel : ViewModelBase
    {
        private readonly Product _product;
        private readonly ProductType _productType;
        private readonly string _appId;
        private readonly IAdditionalContentClient _client;
        private string _preCommand;
        private string _preCommandArgument;
        private string _postCommand;
        private string _postCommandArgument;
        private bool _abortOnPreScriptFail;
        private bool _runPreScriptBeforeSkipOrKill;
        private string _preCommandUninstall;
        private string _preCommandArgumentUninstall;
        private string _postCommandUninstall;
        private string _postCommandArgumentUninstall;
        private bool _abortOnPreScriptFailUninstall;
        private bool _runPreScriptBeforeSkipOrKillUninstall;
        private bool _isRecommendedPreScriptAccepted;
        private bool _isRecommendedPostScriptAccepted;
        private string _selectedAdditionalFile;
        private string _selectedAdditionalFolder;

        public override string FeatureUsageKey => "ManageScripts";

        /// <summary>The dialog, as the factory creates it.</summary>
        public ManageScriptsViewModel(Product product, bool uninstallAllowed, ScriptManagementMode scriptManagementMode,
            ProductType productType = ProductType.Unknown, string appId = null, IAdditionalContentClient client = null,
            ILoggerFactory loggerFactory = null, IAdditionalContentRepository additionalContentRepository = null)
            : this(product, uninstallAllowed, scriptManagementMode, null, null, productType, appId, client, loggerFactory, additionalContentRepository)
        {
        }

        /// <summary>The configuration wizard's scripts tab.</summary>
        public ManageScriptsViewModel(Product product, bool uninstallAllowed, ScriptManagementMode scriptManagementMode,
            IMessageDialogService messageDialogService, IValidationService validationService = null,
            ProductType productType = ProductType.Unknown, string optionalContentApplicationId = null,
            IAdditionalContentClient additionalContentClient = null, ILoggerFactory loggerFactory = null,
            IAdditionalContentRepository additionalContentRepository = null)
            : base(loggerFactory)
        {
            _product = product ?? throw new ArgumentNullException(nameof(product));
            _productType = productType;
            _appId = optionalContentApplicationId;
            _client = additionalContentClient;
            MessageDialogService = messageDialogService;
            ValidationService = validationService;
            Mode = scriptManagementMode;
            UninstallAllowed = uninstallAllowed;
            Title = "Manage Scripts - " + product.Name;
            if (additionalContentRepository != null && !string.IsNullOrEmpty(_appId))
            {
                ContentFolder = additionalContentRepository.GetProductFolderPath(productType.ToString(), _appId);
            }

            RightClickOptions rco = product.RightClickOptions ?? new RightClickOptions();
            _preCommand = rco.PreCommand;
            _preCommandArgument = rco.PreCommandArgument;
            _postCommand = rco.PostCommand;
            _postCommandArgument = rco.PostCommandArgument;
            _abortOnPreScriptFail = rco.AbortOnPreScriptFail;
            _runPreScriptBeforeSkipOrKill = rco.RunPreScriptBeforeSkipOrKill;
            _preCommandUninstall = rco.PreCommandUninstall;
            _preCommandArgumentUninstall = rco.PreCommandArgumentUninstall;
            _postCommandUninstall = rco.PostCommandUninstall;
            _postCommandArgumentUninstall = rco.PostCommandArgumentUninstall;
            _abortOnPreScriptFailUninstall = rco.AbortOnPreScriptFailUninstall;
            _runPreScriptBeforeSkipOrKillUninstall = rco.RunPreScriptBeforeSkipOrKillUninstall;
            AdditionalFiles = new ObservableCollection<string>(rco.AdditionalFiles ?? Enumerable.Empty<string>());
            AdditionalFolders = new ObservableCollection<string>(rco.AdditionalFolders ?? Enumerable.Empty<string>());
            _isRecommendedPreScriptAccepted = product.IsRecommendedPreScriptAccepted;
            _isRecommendedPostScriptAccepted = product.IsRecommendedPostScriptAccepted;

            BrowsePreCommandCommand = new DelegateCommand(async () => PreCommand = await BrowseFileAsync(PreCommand), () => !IsLoading);
            BrowsePostCommandCommand = new DelegateCommand(async () => PostCommand = await BrowseFileAsync(PostCommand), () => !IsLoading);
            BrowsePreCommandUninstallCommand = new DelegateCommand(async () => PreCommandUninstall = await BrowseFileAsync(PreCommandUninstall), () => !IsLoading && UninstallAllowed);
            BrowsePostCommandUninstallCommand = new DelegateCommand(async () => PostCommandUninstall = await BrowseFileAsync(PostCommandUninstall), () => !IsLoading && UninstallAllowed);
            AddFileCommand = new DelegateCommand(async () => await AddFileAsync(), () => !IsLoading);
            RemoveFileCommand = new DelegateCommand(() => RemoveSelected(AdditionalFiles, SelectedAdditionalFile), () => SelectedAdditionalFile != null);
            AddFolderCommand = new DelegateCommand(AddFolder);
            RemoveFolderCommand = new DelegateCommand(() => RemoveSelected(AdditionalFolders, SelectedAdditionalFolder), () => SelectedAdditionalFolder != null);
            OkCommand = new DelegateCommand(OnOk, () => !IsLoading);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public ScriptManagementMode Mode { get; }

        public bool UninstallAllowed { get; }

        /// <summary>The product's folder in the additional content repository, when it has one.</summary>
        public string ContentFolder { get; }

        public bool IsCustomScriptsVisible => Mode != ScriptManagementMode.CatalogScriptsOnly;

        public bool IsCatalogScriptsVisible => Mode != ScriptManagementMode.CustomScriptsOnly;

        public bool HasRecommendedPreScript => !string.IsNullOrEmpty(_product.RecommendedPreScriptPath);

        public bool HasRecommendedPostScript => !string.IsNullOrEmpty(_product.RecommendedPostScriptPath);

        public string RecommendedPreScriptDescription => _product.RecommendedPreScriptDescription;

        public string RecommendedPostScriptDescription => _product.RecommendedPostScriptDescription;

        public string RequiredPreScriptDescription => _product.RequiredPreScriptDescription;

        public string RequiredPostScriptDescription => _product.RequiredPostScriptDescription;

        public string PreCommand { get => _preCommand; set => SetChanged(ref _preCommand, value ?? string.Empty); }

        public string PreCommandArgument { get => _preCommandArgument; set => SetChanged(ref _preCommandArgument, value ?? string.Empty); }

        public string PostCommand { get => _postCommand; set => SetChanged(ref _postCommand, value ?? string.Empty); }

        public string PostCommandArgument { get => _postCommandArgument; set => SetChanged(ref _postCommandArgument, value ?? string.Empty); }

        public bool AbortOnPreScriptFail { get => _abortOnPreScriptFail; set => SetChanged(ref _abortOnPreScriptFail, value); }

        public bool RunPreScriptBeforeSkipOrKill { get => _runPreScriptBeforeSkipOrKill; set => SetChanged(ref _runPreScriptBeforeSkipOrKill, value); }

        public string PreCommandUninstall { get => _preCommandUninstall; set => SetChanged(ref _preCommandUninstall, value ?? string.Empty); }

        public string PreCommandArgumentUninstall { get => _preCommandArgumentUninstall; set => SetChanged(ref _preCommandArgumentUninstall, value ?? string.Empty); }

        public string PostCommandUninstall { get => _postCommandUninstall; set => SetChanged(ref _postCommandUninstall, value ?? string.Empty); }

        public string PostCommandArgumentUninstall { get => _postCommandArgumentUninstall; set => SetChanged(ref _postCommandArgumentUninstall, value ?? string.Empty); }

        public bool AbortOnPreScriptFailUninstall { get => _abortOnPreScriptFailUninstall; set => SetChanged(ref _abortOnPreScriptFailUninstall, value); }

        public bool RunPreScriptBeforeSkipOrKillUninstall { get => _runPreScriptBeforeSkipOrKillUninstall; set => SetChanged(ref _runPreScriptBeforeSkipOrKillUninstall, value); }

        public bool IsRecommendedPreScriptAccepted { get => _isRecommendedPreScriptAccepted; set => SetChanged(ref _isRecommendedPreScriptAccepted, value); }

        public bool IsRecommendedPostScriptAccepted { get => _isRecommendedPostScriptAccepted; set => SetChanged(ref _isRecommendedPostScriptAccepted, value); }

        public ObservableCollection<string> AdditionalFiles { get; }

        public ObservableCollection<string> AdditionalFolders { get; }

        public string SelectedAdditionalFile
        {
            get => _selectedAdditionalFile;
            set
            {
                SetProperty(ref _selectedAdditionalFile, value);
                UpdateCommandStates(RemoveFileCommand);
            }
        }

        public string SelectedAdditionalFolder
        {
            get => _selectedAdditionalFolder;
            set
            {
                SetProperty(ref _selectedAdditionalFolder, value);
                UpdateCommandStates(RemoveFolderCommand);
            }
        }

        public ICommand BrowsePreCommandCommand { get; }
        public ICommand BrowsePostCommandCommand { get; }
        public ICommand BrowsePreCommandUninstallCommand { get; }
        public ICommand BrowsePostCommandUninstallCommand { get; }
        public ICommand AddFileCommand { get; }
        public ICommand RemoveFileCommand { get; }
        public ICommand AddFolderCommand { get; }
        public ICommand RemoveFolderCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>Writes the scripts, files and folders into the product's (or its configuration's) options.</summary>
        public void ApplySettingsToRightClickOptions(RightClickOptions rco)
        {
            if (rco == null)
            {
                return;
            }

            rco.PreCommand = PreCommand;
            rco.PreCommandArgument = PreCommandArgument;
            rco.PostCommand = PostCommand;
            rco.PostCommandArgument = PostCommandArgument;
            rco.AbortOnPreScriptFail = AbortOnPreScriptFail;
            rco.RunPreScriptBeforeSkipOrKill = RunPreScriptBeforeSkipOrKill;
            if (UninstallAllowed)
            {
                rco.PreCommandUninstall = PreCommandUninstall;
                rco.PreCommandArgumentUninstall = PreCommandArgumentUninstall;
                rco.PostCommandUninstall = PostCommandUninstall;
                rco.PostCommandArgumentUninstall = PostCommandArgumentUninstall;
                rco.AbortOnPreScriptFailUninstall = AbortOnPreScriptFailUninstall;
                rco.RunPreScriptBeforeSkipOrKillUninstall = RunPreScriptBeforeSkipOrKillUninstall;
            }

            rco.AdditionalFiles = AdditionalFiles.ToList();
            rco.AdditionalFolders = AdditionalFolders.ToList();
        }

        private void OnOk()
        {
            // The catalog's recommended scripts are accepted or declined on the product itself.
            if (IsCatalogScriptsVisible)
            {
                _product.IsRecommendedPreScriptAccepted = IsRecommendedPreScriptAccepted;
                _product.IsRecommendedPostScriptAccepted = IsRecommendedPostScriptAccepted;
            }

            if (IsCustomScriptsVisible)
            {
                ApplySettingsToRightClickOptions(_product.RightClickOptions);
            }

            DialogResult = true;
        }

        private void SetChanged<T>(ref T field, T value)
        {
            if (SetProperty(ref field, value))
            {
                HasChanges = true;
            }
        }

        private async Task AddFileAsync()
        {
            string path = await BrowseFileAsync(null).ConfigureAwait(true);
            if (!string.IsNullOrEmpty(path) && !AdditionalFiles.Contains(path, StringComparer.OrdinalIgnoreCase))
            {
                AdditionalFiles.Add(path);
                HasChanges = true;
            }
        }

        private void AddFolder()
        {
            using var dialog = new System.Windows.Forms.FolderBrowserDialog();
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK
                && !AdditionalFolders.Contains(dialog.SelectedPath, StringComparer.OrdinalIgnoreCase))
            {
                AdditionalFolders.Add(dialog.SelectedPath);
                HasChanges = true;
            }
        }

        private void RemoveSelected(ObservableCollection<string> items, string selected)
        {
            if (selected != null && items.Remove(selected))
            {
                HasChanges = true;
            }
        }

        /// <summary>
        /// Lets the user choose a file; with the additional content repository it is uploaded for the
        /// product and its path there is returned. Cancelling or a failed upload keeps the current value.
        /// </summary>
        private async Task<string> BrowseFileAsync(string current)
        {
            var dialog = new OpenFileDialog { CheckFileExists = true, Filter = "All files (*.*)|*.*" };
            if (dialog.ShowDialog() != true)
            {
                return current;
            }

            if (_client == null || string.IsNullOrEmpty(_appId))
            {
                return dialog.FileName;
            }

            IsLoading = true;
            try
            {
                AdditionalContentUploadResponse response = await ExecuteConfigApiCallAsync(
                    () => _client.UploadFileAsync(dialog.FileName, _productType.ToString(), _appId),
                    "uploading " + Path.GetFileName(dialog.FileName), Title).ConfigureAwait(true);
                if (response?.Success != true)
                {
                    if (response != null)
                    {
                        MessageDialogService?.ShowError(response.Message ?? "The file could not be uploaded.", Title);
                    }

                    return current;
                }

                return response.FullPath;
            }
            finally
            {
                IsLoading = false;
            }
        }
    }
}
