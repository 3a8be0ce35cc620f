using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.UIResources;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Lists the files of the Local (Staged) Content Repository with their location, version, size,
    /// hash and date, and the repository's used and free space. The list is handed in, loaded
    /// from the service when the dialog loads, or passed in later through <see cref="LoadResponse"/>.
    /// </summary>
    public class LocalContentListDialogViewModel : InformationDialogViewModelBase<LocalContentFileInfo>
    {
        private readonly ILocalContentClient _localContentClient;
        private readonly bool _allowOpenFolder;
        private string _repositoryPath;

        /// <summary>An empty list that waits for <see cref="LoadResponse"/>.</summary>
        public LocalContentListDialogViewModel(ILoggerFactory loggerFactory)
            : this(false, null, null, null, loggerFactory)
        {
            IsLoading = true;
        }

        /// <summary>A list of the given files.</summary>
        public LocalContentListDialogViewModel(string repositoryPath, List<LocalContentFileInfo> files, string initialFilter,
            bool allowOpenFolder, long totalBytes, long availableBytes, ILocalContentClient localContentClient,
            IPermissionsClient permissionsClient, ILoggerFactory loggerFactory)
            : this(allowOpenFolder, localContentClient, permissionsClient, initialFilter, loggerFactory)
        {
            LoadResponse(new LocalContentListResponse
            {
                RepositoryPath = repositoryPath,
                Files = files ?? new List<LocalContentFileInfo>(),
                TotalBytes = totalBytes,
                AvailableBytes = availableBytes
            });
        }

        /// <summary>
        /// A list that <see cref="LoadAsync"/> reads from the service. The permissions client is taken
        /// with the other Config API clients; the list itself needs no permission.
        /// </summary>
        public LocalContentListDialogViewModel(bool allowOpenFolder, ILocalContentClient localContentClient,
            IPermissionsClient permissionsClient, string initialFilter, ILoggerFactory loggerFactory)
            : base(loggerFactory)
        {
            _localContentClient = localContentClient;
            _allowOpenFolder = allowOpenFolder;

            WindowTitle = "Staged Content Repository";
            ItemType = "Files";
            IsRowSelectable = false;
            Filter = initialFilter;

            ColumnConfig.Columns.Add(new Column { Header = "Name", DataField = "Name", StartingWidth = 220, CellPadding = new Thickness(8, 0, 0, 0) });
            ColumnConfig.Columns.Add(new Column { Header = "Location", DataField = "RelativePath", StartingWidth = 240 });
            ColumnConfig.Columns.Add(new Column { Header = "Version", DataField = "FileVersion", StartingWidth = 120 });
            ColumnConfig.Columns.Add(new Column { Header = "Size", DataField = "SizeDisplay", StartingWidth = 100 });
            ColumnConfig.Columns.Add(new Column { Header = "Modified (UTC)", DataField = "LastModifiedUtc", StartingWidth = 150 });
            ColumnConfig.Columns.Add(new Column { Header = "Hash (SHA1)", DataField = "Digest", StartingWidth = 260 });
            AutoSizeWidth(minWidth: 700, maxWidth: 1200, horizontalOverhead: 50);

            View.SortDescriptions.Add(new SortDescription("RelativePath", ListSortDirection.Ascending));

            if (allowOpenFolder)
            {
                SecondaryButtonText = "Open Folder";
                ShowSecondaryButton = true;
                SecondaryCommand = new DelegateCommand(OpenFolder, () => !string.IsNullOrWhiteSpace(RepositoryPath));
            }
        }

        public override string FeatureUsageKey => "LocalContentList";

        /// <summary>The repository's folder on the service's machine.</summary>
        public string RepositoryPath
        {
            get => _repositoryPath;
            private set
            {
                if (SetProperty(ref _repositoryPath, value))
                {
                    UpdateCommandStates(SecondaryCommand);
                }
            }
        }

        /// <summary>Reads the file list from the service; a failure is logged and shown.</summary>
        public override async Task LoadAsync()
        {
            if (_localContentClient == null)
            {
                return;
            }

            IsLoading = true;
            LocalContentListResponse response = await ExecuteConfigApiCallAsync(
                () => _localContentClient.GetFilesAsync(_cancellationToken),
                "retrieving the Staged Content Repository file list",
                "Staged Content").ConfigureAwait(true);
            if (response != null)
            {
                LoadResponse(response);
            }

            IsLoading = false;
        }

        /// <summary>Shows the service's file list and the repository's space.</summary>
        public void LoadResponse(LocalContentListResponse response)
        {
            Items.Clear();
            foreach (LocalContentFileInfo file in response?.Files ?? Enumerable.Empty<LocalContentFileInfo>())
            {
                Items.Add(file);
            }

            RepositoryPath = response?.RepositoryPath;
            Notes.Clear();
            if (!string.IsNullOrWhiteSpace(RepositoryPath))
            {
                Notes.Add("Repository: " + RepositoryPath);
            }

            if (response != null && response.TotalBytes > 0)
            {
                long storedBytes = Items.Sum(f => f.SizeBytes);
                Notes.Add($"{Items.Count} files, {LocalContentFileInfo.FormatBytes(storedBytes)}; " +
                          $"{LocalContentFileInfo.FormatBytes(response.AvailableBytes)} free of {LocalContentFileInfo.FormatBytes(response.TotalBytes)}");
            }

            Target = Items.Count == 0 ? "The Staged Content Repository holds no files." : string.Empty;
            RaisePropertyChanged(nameof(Target));
            RaisePropertyChanged(nameof(Header));
            IsLoading = false;
        }

        protected override bool ItemFilterCheck(LocalContentFileInfo item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            return (item.Name ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0
                || (item.RelativePath ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private void OpenFolder()
        {
            try
            {
                Process.Start(new ProcessStartInfo("explorer.exe", "\"" + RepositoryPath + "\"") { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while opening the Staged Content Repository folder", ex);
                MessageDialogService?.ShowError("Unable to open " + RepositoryPath + ".\n\n" + ex.Message, "Staged Content");
            }
        }
    }
}
