using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.DI;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TordeNia.Dtos;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// The package information window: the catalog's packages of a product or vendor, each with
    /// whether its file is already in the staged content repository; a package's applicability rules
    /// and its more-information page open from here.
    /// </summary>
    public class SdpDetailsViewModel : ViewModelBase
    {
        private readonly ISubFormFactory _subFormFactory;
        private readonly ILocalContentClient _localContentClient;
        private PackageDto _selectedPackage;

        public override string FeatureUsageKey => "PackageInformation";

        public SdpDetailsViewModel(List<PackageDto> packages, string header, string localContentFolder, ISubFormFactory subFormFactory,
            ILocalContentClient localContentClient, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _subFormFactory = subFormFactory;
            _localContentClient = localContentClient;
            Title = header;
            Header = header;
            LocalContentFolder = localContentFolder ?? string.Empty;
            Packages = new ObservableCollection<PackageDto>(packages ?? new List<PackageDto>());
            SelectedPackage = Packages.FirstOrDefault();

            ShowApplicabilityRulesCommand = new DelegateCommand(() => _subFormFactory.CreateApplicabilityRulesView(SelectedPackage).ShowDialog(),
                () => SelectedPackage != null && _subFormFactory != null);
            OpenMoreInfoCommand = new DelegateCommand(() => Process.Start(new ProcessStartInfo(SelectedPackage.MoreInfoUrl) { UseShellExecute = true }),
                () => !string.IsNullOrWhiteSpace(SelectedPackage?.MoreInfoUrl));
            CloseCommand = new DelegateCommand(() => DialogResult = true);
        }

        public string Header { get; }

        public string LocalContentFolder { get; }

        public ObservableCollection<PackageDto> Packages { get; }

        public PackageDto SelectedPackage
        {
            get => _selectedPackage;
            set
            {
                SetProperty(ref _selectedPackage, value);
                RaisePropertyChanged(nameof(IsSelectedPackageStaged));
                UpdateCommandStates(ShowApplicabilityRulesCommand, OpenMoreInfoCommand);
            }
        }

        public ICommand ShowApplicabilityRulesCommand { get; }
        public ICommand OpenMoreInfoCommand { get; }
        public ICommand CloseCommand { get; }

        /// <summary>The packages whose file is in the staged content repository.</summary>
        public ISet<Guid> StagedPackageIds { get; private set; } = new HashSet<Guid>();

        public bool IsSelectedPackageStaged => SelectedPackage != null && StagedPackageIds.Contains(SelectedPackage.ID);

        /// <summary>Reads the staged content repository and finds the packages whose file it holds.</summary>
        public override async Task LoadAsync()
        {
            if (_localContentClient is null || Packages.Count == 0)
            {
                return;
            }

            LocalContentListResponse staged = await ExecuteConfigApiCallAsync(() => _localContentClient.GetFilesAsync(_cancellationToken),
                "reading the staged content", Title).ConfigureAwait(true);
            if (staged is null)
            {
                return;
            }

            StagedPackageIds = FindStagedPackages(Packages, staged.Files);
            RaisePropertyChanged(nameof(StagedPackageIds));
            RaisePropertyChanged(nameof(IsSelectedPackageStaged));
        }

        /// <summary>
        /// A package is staged when a file of its name is in the repository and, where both have a
        /// digest, the digests agree.
        /// </summary>
        internal static ISet<Guid> FindStagedPackages(IEnumerable<PackageDto> packages, IEnumerable<LocalContentFileInfo> files)
        {
            List<LocalContentFileInfo> stagedFiles = files?.ToList() ?? new List<LocalContentFileInfo>();
            var result = new HashSet<Guid>();
            foreach (PackageDto package in packages)
            {
                if (string.IsNullOrEmpty(package.FileName))
                {
                    continue;
                }

                bool found = stagedFiles.Any(f => string.Equals(f.Name, package.FileName, StringComparison.OrdinalIgnoreCase)
                    && (string.IsNullOrEmpty(package.Digest) || string.IsNullOrEmpty(f.Digest)
                        || string.Equals(package.Digest, f.Digest, StringComparison.OrdinalIgnoreCase)));
                if (found)
                {
                    result.Add(package.ID);
                }
            }

            return result;
        }
    }
}
