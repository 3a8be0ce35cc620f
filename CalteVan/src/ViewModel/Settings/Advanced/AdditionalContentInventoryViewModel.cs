using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.UIResources;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Windows.Input;

namespace CalteVan.ViewModel.Settings.Advanced
{
    /// <summary>
    /// The additional content repository's inventory: the files stored per product, with the
    /// repository's used and free space. The inventory is handed in, or loaded later through
    /// <see cref="LoadInventory"/>.
    /// </summary>
    public class AdditionalContentInventoryViewModel : ViewModelBase
    {
        private string _repositoryPath;
        private string _spaceText;

        public AdditionalContentInventoryViewModel(AdditionalContentInventoryResponse inventory) : this(null, CancellationToken.None)
        {
            if (inventory != null)
            {
                LoadInventory(inventory);
            }
        }

        public AdditionalContentInventoryViewModel(ILoggerFactory loggerFactory, CancellationToken cancellationToken) : base(loggerFactory)
        {
            _cancellationToken = cancellationToken;
            Title = "Additional Content Repository";
            IsLoading = true;
            CloseCommand = new DelegateCommand(() => DialogResult = true);
        }

        public ObservableCollection<AdditionalContentProductGroup> Products { get; } = new ObservableCollection<AdditionalContentProductGroup>();

        public string RepositoryPath
        {
            get => _repositoryPath;
            private set => SetProperty(ref _repositoryPath, value);
        }

        /// <summary>"12 files, 1.2 GB; 40 GB free of 100 GB".</summary>
        public string SpaceText
        {
            get => _spaceText;
            private set => SetProperty(ref _spaceText, value);
        }

        public bool IsEmpty => !IsLoading && Products.Count == 0;

        public ICommand CloseCommand { get; }

        /// <summary>Shows the inventory, products by name.</summary>
        public void LoadInventory(AdditionalContentInventoryResponse inventory)
        {
            Products.Clear();
            foreach (AdditionalContentProductGroup product in (inventory?.Products ?? Enumerable.Empty<AdditionalContentProductGroup>())
                .OrderBy(p => p.ProductName, StringComparer.OrdinalIgnoreCase))
            {
                Products.Add(product);
            }

            RepositoryPath = inventory?.RepositoryPath;
            int fileCount = Products.Sum(p => p.Files?.Count ?? 0);
            long storedBytes = Products.SelectMany(p => p.Files ?? Enumerable.Empty<AdditionalContentFileInfo>()).Sum(f => f.SizeBytes);
            SpaceText = inventory == null
                ? string.Empty
                : $"{fileCount} files, {LocalContentFileInfo.FormatBytes(storedBytes)}; {LocalContentFileInfo.FormatBytes(inventory.AvailableBytes)} free of {LocalContentFileInfo.FormatBytes(inventory.TotalBytes)}";
            IsLoading = false;
            RaisePropertyChanged(nameof(IsEmpty));
        }
    }
}
