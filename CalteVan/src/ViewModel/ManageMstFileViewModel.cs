using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.UIResources;
using Microsoft.Win32;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// A product's transform files: the MST applied to its MSI and the CAB that goes with it
    /// (RightClickOptions.TransformFile and CabTransformFile). With the additional content
    /// repository a chosen file is uploaded there for the product, so that the service can read
    /// it; otherwise the local path is kept.
    /// </summary>
    public class ManageMstFileViewModel : ViewModelBase
    {
        private readonly ProductType _productType;
        private readonly string _appId;
        private readonly IAdditionalContentClient _client;
        private string _mstFilePath;
        private string _cabFilePath;

        public ManageMstFileViewModel(
            string mstFilePath = null,
            string cabFilePath = null,
            ProductType productType = ProductType.Unknown,
            string appId = null,
            IAdditionalContentClient additionalContentClient = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _mstFilePath = mstFilePath ?? string.Empty;
            _cabFilePath = cabFilePath ?? string.Empty;
            _productType = productType;
            _appId = appId;
            _client = additionalContentClient;
            Title = "Manage MST File";

            BrowseMstFileCommand = new DelegateCommand(async () => await BrowseAsync(".mst"), () => !IsLoading);
            BrowseCabFileCommand = new DelegateCommand(async () => await BrowseAsync(".cab"), () => !IsLoading);
            ClearMstFileCommand = new DelegateCommand(() => MstFilePath = string.Empty, () => !string.IsNullOrEmpty(MstFilePath));
            ClearCabFileCommand = new DelegateCommand(() => CabFilePath = string.Empty, () => !string.IsNullOrEmpty(CabFilePath));
            OkCommand = new DelegateCommand(() => DialogResult = true, () => !IsLoading);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        /// <summary>The MST transform file; empty for none.</summary>
        public string MstFilePath
        {
            get => _mstFilePath;
            set
            {
                if (SetProperty(ref _mstFilePath, value ?? string.Empty))
                {
                    HasChanges = true;
                    UpdateCommandStates(ClearMstFileCommand);
                }
            }
        }

        /// <summary>The CAB file that goes with the transform; empty for none.</summary>
        public string CabFilePath
        {
            get => _cabFilePath;
            set
            {
                if (SetProperty(ref _cabFilePath, value ?? string.Empty))
                {
                    HasChanges = true;
                    UpdateCommandStates(ClearCabFileCommand);
                }
            }
        }

        public ICommand BrowseMstFileCommand { get; }
        public ICommand BrowseCabFileCommand { get; }
        public ICommand ClearMstFileCommand { get; }
        public ICommand ClearCabFileCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        private async Task BrowseAsync(string extension)
        {
            bool isMst = extension == ".mst";
            var dialog = new OpenFileDialog
            {
                CheckFileExists = true,
                Filter = isMst ? "Transform files (*.mst)|*.mst" : "Cabinet files (*.cab)|*.cab"
            };
            if (dialog.ShowDialog() != true)
            {
                return;
            }

            if (!string.Equals(Path.GetExtension(dialog.FileName), extension, StringComparison.OrdinalIgnoreCase))
            {
                MessageDialogService?.ShowError("Choose a " + extension.ToUpperInvariant().TrimStart('.') + " file.", Title);
                return;
            }

            string path = dialog.FileName;
            if (_client != null && !string.IsNullOrEmpty(_appId))
            {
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

                        return;
                    }

                    path = response.FullPath;
                }
                finally
                {
                    IsLoading = false;
                }
            }

            if (isMst)
            {
                MstFilePath = path;
            }
            else
            {
                CabFilePath = path;
            }
        }
    }
}
