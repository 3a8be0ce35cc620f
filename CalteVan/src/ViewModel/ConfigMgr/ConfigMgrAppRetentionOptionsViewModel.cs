using CalteVan.UIResources;
using TordeNia;
using System;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.ConfigMgr
{
    /// <summary>
    /// A product's (or vendor's) ConfigMgr application update mode, upgrade delay and retention,
    /// each either inherited from the global options or overridden. OK writes them into the given
    /// right-click options.
    /// </summary>
    public class ConfigMgrAppRetentionOptionsViewModel : ViewModelBase
    {
        public const int MaxRetentionRange = 10;
        public const int MaxUpgradeDelay = 32;

        private readonly RightClickOptions _rightClickOptions;
        private UpdateMode _updateMode;
        private bool _overrideGlobalRetention;
        private bool _enableAppRetention;
        private int _retentionRange;
        private bool _removeAdminCategories;
        private bool _deleteDeployments;
        private bool _overrideUpgradeDelay;
        private int _upgradeDelay;

        public ConfigMgrAppRetentionOptionsViewModel(RightClickOptions rightClickOptions, int globalDelayValue = 0) : base(null)
        {
            _rightClickOptions = rightClickOptions ?? throw new ArgumentNullException(nameof(rightClickOptions));
            GlobalDelayValue = globalDelayValue;
            Title = "Application Update and Retention";

            _updateMode = rightClickOptions.SccmAppUpdateMode;
            _overrideGlobalRetention = rightClickOptions.EnableSccmAppRetention.HasValue;
            _enableAppRetention = rightClickOptions.EnableSccmAppRetention == true;
            _retentionRange = Math.Min(MaxRetentionRange, Math.Max(0, rightClickOptions.SccmAppRetentionRange ?? 0));
            _removeAdminCategories = rightClickOptions.SccmAppRetentionRemoveAdminCategories == true;
            _deleteDeployments = rightClickOptions.SccmAppRetentionDeleteDeployments == true;
            _overrideUpgradeDelay = rightClickOptions.SccmAppUpgradeDelay.HasValue;
            _upgradeDelay = rightClickOptions.SccmAppUpgradeDelay ?? globalDelayValue;

            OkCommand = new DelegateCommand(() =>
            {
                ApplySettingsToRightClickOptions(_rightClickOptions);
                DialogResult = true;
            });
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        /// <summary>The global upgrade delay, in days, shown while the product inherits it.</summary>
        public int GlobalDelayValue { get; }

        public UpdateMode UpdateMode
        {
            get => _updateMode;
            set
            {
                if (SetProperty(ref _updateMode, value))
                {
                    RaisePropertyChanged(nameof(IsUpgradeDelayApplicable));
                }
            }
        }

        /// <summary>A new application per version is never delayed.</summary>
        public bool IsUpgradeDelayApplicable => UpdateMode != UpdateMode.CreateNew;

        public bool OverrideGlobalRetention
        {
            get => _overrideGlobalRetention;
            set
            {
                if (SetProperty(ref _overrideGlobalRetention, value) && !value)
                {
                    EnableAppRetention = false;
                }

                RaisePropertyChanged(nameof(AreRetentionOptionsEnabled));
            }
        }

        /// <summary>Switching retention off clears the options under it.</summary>
        public bool EnableAppRetention
        {
            get => _enableAppRetention;
            set
            {
                if (SetProperty(ref _enableAppRetention, value) && !value)
                {
                    RetentionRange = 0;
                    RemoveAdminCategories = false;
                    DeleteDeployments = false;
                }

                RaisePropertyChanged(nameof(AreRetentionOptionsEnabled));
            }
        }

        public bool AreRetentionOptionsEnabled => OverrideGlobalRetention && EnableAppRetention;

        /// <summary>How many earlier applications are kept (0 to 10).</summary>
        public int RetentionRange
        {
            get => _retentionRange;
            set => SetProperty(ref _retentionRange, Math.Min(MaxRetentionRange, Math.Max(0, value)));
        }

        public bool RemoveAdminCategories { get => _removeAdminCategories; set => SetProperty(ref _removeAdminCategories, value); }

        public bool DeleteDeployments { get => _deleteDeployments; set => SetProperty(ref _deleteDeployments, value); }

        public bool OverrideUpgradeDelay
        {
            get => _overrideUpgradeDelay;
            set
            {
                if (SetProperty(ref _overrideUpgradeDelay, value) && !value)
                {
                    UpgradeDelay = GlobalDelayValue;
                }
            }
        }

        /// <summary>The upgrade delay, in days (0 to 32).</summary>
        public int UpgradeDelay
        {
            get => _upgradeDelay;
            set => SetProperty(ref _upgradeDelay, Math.Min(MaxUpgradeDelay, Math.Max(0, value)));
        }

        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>
        /// Writes the choices into the options; an option that is not overridden is written as null
        /// (inherit).
        /// </summary>
        public void ApplySettingsToRightClickOptions(RightClickOptions target)
        {
            if (target == null)
            {
                return;
            }

            target.SccmAppUpdateMode = UpdateMode;
            target.EnableSccmAppRetention = OverrideGlobalRetention ? EnableAppRetention : (bool?)null;
            target.SccmAppRetentionRange = OverrideGlobalRetention ? RetentionRange : (int?)null;
            target.SccmAppRetentionRemoveAdminCategories = OverrideGlobalRetention ? RemoveAdminCategories : (bool?)null;
            target.SccmAppRetentionDeleteDeployments = OverrideGlobalRetention ? DeleteDeployments : (bool?)null;
            target.SccmAppUpgradeDelay = OverrideUpgradeDelay && IsUpgradeDelayApplicable ? UpgradeDelay : (int?)null;
        }
    }
}
