using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Wsus
{
    /// <summary>
    /// The WSUS content folders that no published update references any more: lists them with their
    /// size and main installer, and deletes the selected ones.
    /// </summary>
    public class UnreferencedFoldersViewModel : PickerDialogViewModelBase<UnreferencedFoldersViewModel.FolderItem>
    {
        private const double OneMegabyte = 1024 * 1024;

        private readonly IWsusService _wsusService;
        private string _statusText;

        public override string FeatureUsageKey => "WsusUnreferencedFolders";

        public UnreferencedFoldersViewModel(IWsusService wsusService, ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _wsusService = wsusService ?? throw new ArgumentNullException(nameof(wsusService));
            Title = "Show WSUS Unreferenced Folders";
            WindowTitle = Title;
            ItemType = "Unreferenced Folders";
            OkButtonText = "Delete Selected";
            CancelButtonText = "Close";

            ColumnConfig.Columns.Add(new Column { Header = "Folder", DataField = nameof(FolderItem.Path), StartingWidth = 380 });
            ColumnConfig.Columns.Add(new Column { Header = "File", DataField = nameof(FolderItem.MainFile), StartingWidth = 220 });
            ColumnConfig.Columns.Add(new Column { Header = "Size", DataField = nameof(FolderItem.SizeText), StartingWidth = 100 });
            AutoSizeWidth(700, 1100);

            View.SortDescriptions.Add(new SortDescription(nameof(FolderItem.SizeBytes), ListSortDirection.Descending));
            PropertyChanged += (_, e) =>
            {
                if (e.PropertyName == nameof(SelectedCount))
                {
                    UpdateStatus();
                }
            };
        }

        /// <summary>A content folder with its size and main installer.</summary>
        public sealed class FolderItem : BindableBase, ISelectable
        {
            private bool _isSelected;

            public FolderItem(string path, string mainFile, long sizeBytes)
            {
                Path = path;
                MainFile = mainFile;
                SizeBytes = sizeBytes;
            }

            public string Id => Path;
            public string Path { get; }
            public string MainFile { get; }
            public long SizeBytes { get; }
            public string SizeText => FormatSize(SizeBytes);

            public bool IsSelected
            {
                get => _isSelected;
                set => SetProperty(ref _isSelected, value);
            }
        }

        /// <summary>"3 folders displayed, 1 folder selected (12.50 MB)".</summary>
        public string StatusText
        {
            get => _statusText;
            private set => SetProperty(ref _statusText, value);
        }

        public static string FormatSize(long size) => (size / OneMegabyte).ToString("0.00", CultureInfo.InvariantCulture) + " MB";

        public override async Task LoadAsync()
        {
            IsLoading = true;
            try
            {
                List<string> folders = await ExecuteConfigApiCallAsync(() => _wsusService.GetUnreferencedPackageFolders(),
                    "querying WSUS for unreferenced folders", "Error").ConfigureAwait(true) ?? new List<string>();
                Items.Clear();
                foreach (string folder in folders)
                {
                    var directory = new DirectoryInfo(folder);
                    Items.Add(new FolderItem(folder, GetMainFile(directory), GetFolderSize(directory)));
                }
            }
            finally
            {
                IsLoading = false;
                UpdateStatus();
            }
        }

        protected override bool ItemFilterCheck(FolderItem item)
        {
            return string.IsNullOrWhiteSpace(Filter)
                || item.Path.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0
                || item.MainFile.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        protected override bool CanExecuteOk() => !IsLoading && SelectedCount > 0;

        /// <summary>Deletes the selected folders after a confirmation; a folder that can't be deleted stays listed.</summary>
        protected override void OnOkExecute()
        {
            if (MessageDialogService?.ShowQuestion("Delete the selected folders? Their content can't be restored.",
                    "Delete unreferenced folders?", MessageDialogButton.YesNo) != MessageDialogResult.Yes)
            {
                return;
            }

            int deleted = 0;
            long deletedSize = 0;
            foreach (FolderItem item in Items.Where(i => i.IsSelected).ToList())
            {
                try
                {
                    new DirectoryInfo(item.Path).Delete(true);
                    deleted++;
                    deletedSize += item.SizeBytes;
                    Items.Remove(item);
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning("Could not delete " + item.Path + ": " + ex.Message);
                }
            }

            UpdateStatus();
            MessageDialogService?.ShowInformation($"{deleted} folders deleted [{FormatSize(deletedSize)}]", Title, MessageDialogButton.OK);
        }

        private void UpdateStatus()
        {
            int count = Items.Count;
            List<FolderItem> selected = Items.Where(i => i.IsSelected).ToList();
            StatusText = $"{count} {(count > 1 ? "folders" : "folder")} displayed, {selected.Count} {(selected.Count > 1 ? "folders" : "folder")} selected ({FormatSize(selected.Sum(i => i.SizeBytes))})";
        }

        private static long GetFolderSize(DirectoryInfo directory)
        {
            try
            {
                return directory.GetFiles().Sum(f => f.Length) + directory.GetDirectories().Sum(GetFolderSize);
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>The first installer (exe, msi, msp) in the folder's first subfolder, other than the script runner.</summary>
        private static string GetMainFile(DirectoryInfo folder)
        {
            try
            {
                return folder.GetDirectories()[0].GetFiles("*", SearchOption.TopDirectoryOnly)
                    .Where(f => new[] { ".exe", ".msi", ".msp" }.Contains(f.Extension, StringComparer.OrdinalIgnoreCase))
                    .Where(f => !string.Equals(f.Name, "RallaTix-ScriptRunner.exe", StringComparison.OrdinalIgnoreCase))
                    .Select(f => f.Name)
                    .FirstOrDefault() ?? string.Empty;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }
    }
}
