using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.UIResources;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// ConfigMgr › Options ("ConfigMgr Apps Options"): the package source folder, content
    /// distribution, application update and retention, console folder and SMS provider connection.
    /// The values are read from the settings and written back by <see cref="SetSettings"/> when Apply
    /// saves.
    /// </summary>
    public class BaseInstallOptionsViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISubFormFactory _subFormFactory;
        private bool _loading;
        private bool _allowAppTaskSequence;
        private bool _allowDPFromSiteDefaultBoundary;
        private string _consoleFolderPath;
        private bool _delayAppUpgrade;
        private int _delayAppUpgradeValue = 1;
        private bool _deleteAppDeployments;
        private bool _distributeToAllDPs;
        private bool _enableAppRetention;
        private int _appRetentionRange;
        private bool _moveApplications;
        private string _packageSourceFolder;
        private PackageUpdateOptions _packageUpdateOption;
        private bool _removeAdminCategoriesFromRetainedApps;
        private bool _removeVersionFromName;
        private bool _signDetectionScripts;

        public BaseInstallOptionsViewModel(
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IEventAggregator eventAggregator,
            IValidationService validationService,
            IMessageDialogService messageDialogService,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            EventAggregator = eventAggregator;
            ValidationService = validationService;
            MessageDialogService = messageDialogService;

            SelectDistributionPointGroupsCommand = new DelegateCommand(SelectDistributionPointGroups, () => !DistributeToAllDPs);
            BrowseConsoleFolderCommand = new DelegateCommand(BrowseConsoleFolder, () => MoveApplications);
            ConfigureSmsProviderCommand = new DelegateCommand(() => _subFormFactory.CreateSmsProviderConnectionView().ShowDialog());
            OpenAppManagerCommand = new DelegateCommand(() => _subFormFactory.CreateConfigMgrAppManagerView().ShowDialog());

            LoadFrom(_coreSettingsService.GetCoreSettings());
        }

        public ObservableCollection<SmsDistributionPointGroup> DistributionPointGroups { get; } = new ObservableCollection<SmsDistributionPointGroup>();

        public ICommand SelectDistributionPointGroupsCommand { get; }
        public ICommand BrowseConsoleFolderCommand { get; }
        public ICommand ConfigureSmsProviderCommand { get; }
        public ICommand OpenAppManagerCommand { get; }

        public bool AllowAppTaskSequence { get => _allowAppTaskSequence; set => SetTracked(ref _allowAppTaskSequence, value); }
        public bool AllowDPFromSiteDefaultBoundary { get => _allowDPFromSiteDefaultBoundary; set => SetTracked(ref _allowDPFromSiteDefaultBoundary, value); }
        public string ConsoleFolderPath { get => _consoleFolderPath; set => SetTracked(ref _consoleFolderPath, value); }
        public bool DeleteAppDeployments { get => _deleteAppDeployments; set => SetTracked(ref _deleteAppDeployments, value); }
        public bool RemoveAdminCategoriesFromRetainedApps { get => _removeAdminCategoriesFromRetainedApps; set => SetTracked(ref _removeAdminCategoriesFromRetainedApps, value); }
        public bool RemoveVersionFromName { get => _removeVersionFromName; set => SetTracked(ref _removeVersionFromName, value); }
        public bool SignDetectionScripts { get => _signDetectionScripts; set => SetTracked(ref _signDetectionScripts, value); }
        public int AppRetentionRange { get => _appRetentionRange; set => SetTracked(ref _appRetentionRange, value); }

        /// <summary>The delay, in days (1 to 32), before an application is upgraded.</summary>
        public int DelayAppUpgradeValue { get => _delayAppUpgradeValue; set => SetTracked(ref _delayAppUpgradeValue, value); }

        public bool DelayAppUpgrade
        {
            get => _delayAppUpgrade;
            set => SetTracked(ref _delayAppUpgrade, value);
        }

        public bool EnableAppRetention
        {
            get => _enableAppRetention;
            set => SetTracked(ref _enableAppRetention, value);
        }

        public bool DistributeToAllDPs
        {
            get => _distributeToAllDPs;
            set
            {
                if (SetTracked(ref _distributeToAllDPs, value))
                {
                    UpdateCommandStates(SelectDistributionPointGroupsCommand);
                }
            }
        }

        public bool MoveApplications
        {
            get => _moveApplications;
            set
            {
                if (SetTracked(ref _moveApplications, value))
                {
                    UpdateCommandStates(BrowseConsoleFolderCommand);
                }
            }
        }

        /// <summary>
        /// Creating a new application for each version cannot be delayed: choosing it clears the delay.
        /// </summary>
        public PackageUpdateOptions PackageUpdateOption
        {
            get => _packageUpdateOption;
            set
            {
                if (SetTracked(ref _packageUpdateOption, value) && value == PackageUpdateOptions.CreateNewOne)
                {
                    DelayAppUpgrade = false;
                }
            }
        }

        /// <summary>The content source folder; a UNC path is required.</summary>
        public string PackageSourceFolder
        {
            get => _packageSourceFolder;
            set
            {
                if (SetTracked(ref _packageSourceFolder, value))
                {
                    ValidatePackageSourceFolder();
                }
            }
        }

        public bool IsConfigMgrSourceProperlyConfigured => IsUncPath(PackageSourceFolder);

        /// <summary>Writes this page's values into the settings that Apply saves.</summary>
        public override void SetSettings(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            settings.DelayAppUpgrade = DelayAppUpgrade ? DelayAppUpgradeValue : 0;
            settings.SignDetectionScripts = SignDetectionScripts;
            settings.DistributeToAllDPs = DistributeToAllDPs;
            settings.PackageSourceFolder = PackageSourceFolder;
            settings.AllowAppTaskSequence = AllowAppTaskSequence;
            settings.AllowDPFromSiteDefaultBoundary = AllowDPFromSiteDefaultBoundary;
            settings.PackageUpdateOption = PackageUpdateOption;
            settings.EnableAppRetention = EnableAppRetention;
            settings.AppRetentionRange = AppRetentionRange;
            settings.AppRetentionDeleteDeployments = DeleteAppDeployments;
            settings.RemoveAdminCategoriesFromRetainedApps = RemoveAdminCategoriesFromRetainedApps;
            settings.RemoveAppVersion = RemoveVersionFromName;
            settings.MoveApplications = MoveApplications;
            settings.ConsoleFolderPath = ConsoleFolderPath;
            settings.DpGroupList.Clear();
            settings.DpGroupList.AddRange(DistributionPointGroups);
        }

        public override System.Threading.Tasks.Task ReloadFromSettingsAsync()
        {
            LoadFrom(_coreSettingsService.GetCoreSettings());
            return System.Threading.Tasks.Task.CompletedTask;
        }

        private void LoadFrom(CoreSettings options)
        {
            _loading = true;
            try
            {
                // A stored delay of 0 means no delay; the delay control accepts 1 to 32.
                DelayAppUpgrade = options.DelayAppUpgrade != 0;
                if (options.DelayAppUpgrade != 0)
                {
                    DelayAppUpgradeValue = options.DelayAppUpgrade;
                }

                SignDetectionScripts = options.SignDetectionScripts;
                DistributeToAllDPs = options.DistributeToAllDPs;
                PackageSourceFolder = options.PackageSourceFolder;
                AllowAppTaskSequence = options.AllowAppTaskSequence;
                AllowDPFromSiteDefaultBoundary = options.AllowDPFromSiteDefaultBoundary;
                // After the delay: a new application per version clears it again.
                PackageUpdateOption = options.PackageUpdateOption;
                EnableAppRetention = options.EnableAppRetention;
                AppRetentionRange = options.AppRetentionRange;
                DeleteAppDeployments = options.AppRetentionDeleteDeployments;
                RemoveAdminCategoriesFromRetainedApps = options.RemoveAdminCategoriesFromRetainedApps;
                RemoveVersionFromName = options.RemoveAppVersion;
                MoveApplications = options.MoveApplications;
                ConsoleFolderPath = options.ConsoleFolderPath;

                DistributionPointGroups.Clear();
                foreach (SmsDistributionPointGroup group in options.DpGroupList ?? new List<SmsDistributionPointGroup>())
                {
                    DistributionPointGroups.Add(group);
                }
            }
            finally
            {
                _loading = false;
            }

            ResetChangeTracking();
        }

        private bool SetTracked<T>(ref T storage, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            if (!SetProperty(ref storage, value, propertyName))
            {
                return false;
            }

            if (!_loading)
            {
                PublishSettingsChanged();
            }

            return true;
        }

        private static bool IsUncPath(string path)
        {
            return !string.IsNullOrWhiteSpace(path) && path.StartsWith(@"\\", StringComparison.Ordinal);
        }

        private void ValidatePackageSourceFolder()
        {
            ValidateAndUpdateError("ConfigMgr Options", "Package Source", nameof(PackageSourceFolder), "Package source folder",
                string.IsNullOrWhiteSpace(PackageSourceFolder) || IsUncPath(PackageSourceFolder)
                    ? null
                    : "The package source folder must be a UNC path (\\\\server\\share).",
                ValidationSeverity.Error);
            RaisePropertyChanged(nameof(IsConfigMgrSourceProperlyConfigured));
        }

        /// <summary>Picks the distribution point groups that new content goes to.</summary>
        private void SelectDistributionPointGroups()
        {
            try
            {
                var view = _subFormFactory.CreateSmsDistributionPointGroupView("Content Distribution",
                    DistributionPointGroups.Select(g => g.GroupId).ToList());
                if (view.ShowDialog() == true && view.DataContext is SmsDistributionPointGroupViewModel picker)
                {
                    DistributionPointGroups.Clear();
                    foreach (var group in picker.Items.Where(g => g.IsSelected))
                    {
                        DistributionPointGroups.Add(new SmsDistributionPointGroup(group.Name, group.Id));
                    }

                    PublishSettingsChanged();
                }
            }
            catch (Exception ex)
            {
                MessageDialogService?.ShowError("Failed to connect to ConfigMgr to gather Distribution Point Groups. Error: " + ex.GetBaseException().Message,
                    "DP Group Enumeration", MessageDialogButton.OK);
            }
        }

        /// <summary>Picks the console folder that published applications are moved to.</summary>
        private void BrowseConsoleFolder()
        {
            var view = _subFormFactory.CreateConsoleFolderBrowserView(ConsoleFolderPath);
            if (view.ShowDialog() == true && view.DataContext is ConfigMgr.ConsoleFolderBrowserViewModel browser)
            {
                ConsoleFolderPath = browser.SelectedFolderPath;
            }
        }
    }
}
