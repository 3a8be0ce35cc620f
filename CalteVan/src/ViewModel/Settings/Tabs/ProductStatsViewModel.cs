using CalteVan.UIResources;
using System.Linq;
using ProductType = PelbeFen.Enums.ProductType;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Holds the per-tab configuration-summary statistics so cross-view updates only raise change
    /// notifications for properties backed by a real mutation. Separating this from
    /// <c>SettingsViewModel</c> removes the need for a blanket <c>RaisePropertyChanged()</c> dance
    /// after every summary build.
    /// </summary>
    public sealed class ProductStatsViewModel : BindableBase
    {
        private int _totalProducts;
        private int _enabledProducts;
        private int _msiCount;
        private int _exeCount;
        private int _mspCount;
        private int _userContextCount;
        private int _systemContextCount;
        private int _pausedCount;
        private int _hasPreScript;
        private int _hasPostScript;
        private int _hasTransformFile;
        private int _hasCustomArgs;
        private int _hasCustomName;
        private int _hasCategories;
        private int _hasAssignments;
        private int _hasReturnCodes;
        private int _hasLogging;
        private int _hasBlockingProcess;
        private int _isFeatured;
        private int _excludedFromAutoEnroll;
        private int _deletesShortcut;
        private int _disablesSelfUpdater;
        private int _isMetadataOnly;
        private int _republishCount;
        private int _publishNowCount;
        private int _recreateDetectionCount;

        /// <summary>
        /// Type of the product being configured; decides which groups of counts are visible. Starts
        /// as Unknown, so before the first set only install-context stats are shown.
        /// </summary>
        public ProductType ProductType
        {
            get => _productType;
            set
            {
                // Returning early on an equal value keeps a repeated assignment from raising seven
                // change notifications for nothing.
                if (_productType == value)
                {
                    return;
                }

                // The Show* flags are computed from _productType with no setters of their own, so
                // each must be raised here by hand. Adding a new Show* property means adding it to
                // this list, or the screen keeps the old visibility.
                _productType = value;
                RaisePropertyChanged(nameof(ProductType));
                RaisePropertyChanged(nameof(ShowMspStats));
                RaisePropertyChanged(nameof(ShowInstallContextStats));
                RaisePropertyChanged(nameof(ShowCategoriesStats));
                RaisePropertyChanged(nameof(ShowAssignmentsStats));
                RaisePropertyChanged(nameof(ShowFeaturedStats));
                RaisePropertyChanged(nameof(ShowMetadataOnlyStats));
            }
        }

        public int TotalProducts { get => _totalProducts; private set => SetProperty(ref _totalProducts, value); }
        public int EnabledProducts { get => _enabledProducts; private set => SetProperty(ref _enabledProducts, value); }
        public int MsiCount { get => _msiCount; private set => SetProperty(ref _msiCount, value); }
        public int ExeCount { get => _exeCount; private set => SetProperty(ref _exeCount, value); }
        public int MspCount { get => _mspCount; private set => SetProperty(ref _mspCount, value); }
        public int UserContextCount { get => _userContextCount; private set => SetProperty(ref _userContextCount, value); }
        public int SystemContextCount { get => _systemContextCount; private set => SetProperty(ref _systemContextCount, value); }
        public int PausedCount { get => _pausedCount; private set => SetProperty(ref _pausedCount, value); }
        public int HasPreScript { get => _hasPreScript; private set => SetProperty(ref _hasPreScript, value); }
        public int HasPostScript { get => _hasPostScript; private set => SetProperty(ref _hasPostScript, value); }
        public int HasTransformFile { get => _hasTransformFile; private set => SetProperty(ref _hasTransformFile, value); }
        public int HasCustomArgs { get => _hasCustomArgs; private set => SetProperty(ref _hasCustomArgs, value); }
        public int HasCustomName { get => _hasCustomName; private set => SetProperty(ref _hasCustomName, value); }
        public int HasCategories { get => _hasCategories; private set => SetProperty(ref _hasCategories, value); }
        public int HasAssignments { get => _hasAssignments; private set => SetProperty(ref _hasAssignments, value); }
        public int HasReturnCodes { get => _hasReturnCodes; private set => SetProperty(ref _hasReturnCodes, value); }
        public int HasLogging { get => _hasLogging; private set => SetProperty(ref _hasLogging, value); }
        public int HasBlockingProcess { get => _hasBlockingProcess; private set => SetProperty(ref _hasBlockingProcess, value); }
        public int IsFeatured { get => _isFeatured; private set => SetProperty(ref _isFeatured, value); }
        public int ExcludedFromAutoEnroll { get => _excludedFromAutoEnroll; private set => SetProperty(ref _excludedFromAutoEnroll, value); }
        public int DeletesShortcut { get => _deletesShortcut; private set => SetProperty(ref _deletesShortcut, value); }
        public int DisablesSelfUpdater { get => _disablesSelfUpdater; private set => SetProperty(ref _disablesSelfUpdater, value); }
        public int IsMetadataOnly { get => _isMetadataOnly; private set => SetProperty(ref _isMetadataOnly, value); }
        public int RepublishCount { get => _republishCount; private set => SetProperty(ref _republishCount, value); }
        public int PublishNowCount { get => _publishNowCount; private set => SetProperty(ref _publishNowCount, value); }
        public int RecreateDetectionCount { get => _recreateDetectionCount; private set => SetProperty(ref _recreateDetectionCount, value); }

        /// <summary>
        /// Product types treated as the Intune app tabs; both ShowAssignmentsStats and
        /// ShowFeaturedStats depend on this list, so a new Intune type must be added here to show
        /// either group.
        /// </summary>
        private bool IsIntuneTab => _productType == ProductType.IntuneApp
            || _productType == ProductType.IntuneUpdate
            || _productType == ProductType.IntuneCustomApp
            || _productType == ProductType.IntuneCustomUpdate
            || _productType == ProductType.IntuneWinGetApp
            || _productType == ProductType.IntuneWinGetUpdate;

        /// <summary>
        /// The UI Custom + Category panes render these stats on the configuration summary; the
        /// Intune app-wizard panes render the old summary's set (Categories + Assignments + Featured
        /// on IntuneApp, Featured alone on EXETab). Summary wrappers hide per product type so each
        /// wrapper only shows stats that are actually populated on its panes.
        /// </summary>
        public bool ShowMspStats => _productType == ProductType.WsusUpdate || _productType == ProductType.WsusCustomUpdate || _productType == ProductType.IntuneUpdate;
        /// <summary>
        /// Hidden only for WsusUpdate and WsusCustomUpdate, the two types that show metadata-only stats instead.
        /// IntuneUpdate is the one type that shows both MSP and install-context stats.
        /// </summary>
        public bool ShowInstallContextStats => _productType != ProductType.WsusUpdate && _productType != ProductType.WsusCustomUpdate;
        /// <summary>
        /// Visible for every type except WsusUpdate, WsusCustomUpdate and Unknown, so the default type shows no
        /// category counts.
        /// </summary>
        public bool ShowCategoriesStats => _productType != ProductType.WsusUpdate && _productType != ProductType.WsusCustomUpdate && _productType != ProductType.Unknown;
        public bool ShowAssignmentsStats => IsIntuneTab;
        public bool ShowFeaturedStats => IsIntuneTab;
        /// <summary>
        /// Exact complement of ShowInstallContextStats: for any product type exactly one of the two
        /// is visible.
        /// </summary>
        public bool ShowMetadataOnlyStats => _productType == ProductType.WsusUpdate || _productType == ProductType.WsusCustomUpdate;
        /// <summary>
        /// Declared after the Show* properties, but field initializers run before the constructor,
        /// so the getters never see an unset value.
        /// </summary>
        private ProductType _productType = ProductType.Unknown;

        public ProductStatsViewModel()
        {
        }

        /// <summary>
        /// Replaces every count in one call. SetProperty raises a change only for values that
        /// actually differ, so an unchanged summary causes no screen updates. No range checks are
        /// made; negative values are stored as given.
        /// </summary>
        public void Update(
            int totalProducts,
            int enabledProducts,
            int msi,
            int exe,
            int msp,
            int system,
            int user,
            int paused,
            int preScript,
            int postScript,
            int transformFile,
            int customArgs,
            int customName,
            int categories,
            int assignments,
            int returnCodes,
            int logging,
            int blockingProcess,
            int featured,
            int excludedAutoEnroll,
            int deletesShortcut,
            int disablesSelfUpdater,
            int metadataOnly,
            int republish,
            int publishNow,
            int recreateDetection)
        {
            TotalProducts = totalProducts;
            EnabledProducts = enabledProducts;
            MsiCount = msi;
            ExeCount = exe;
            MspCount = msp;
            // The parameters come in system-then-user order while the fields are declared
            // user-then-system; callers must pass them by position in this order or the two counts
            // swap on screen.
            SystemContextCount = system;
            UserContextCount = user;
            PausedCount = paused;
            HasPreScript = preScript;
            HasPostScript = postScript;
            HasTransformFile = transformFile;
            HasCustomArgs = customArgs;
            HasCustomName = customName;
            HasCategories = categories;
            HasAssignments = assignments;
            HasReturnCodes = returnCodes;
            HasLogging = logging;
            HasBlockingProcess = blockingProcess;
            IsFeatured = featured;
            ExcludedFromAutoEnroll = excludedAutoEnroll;
            DeletesShortcut = deletesShortcut;
            DisablesSelfUpdater = disablesSelfUpdater;
            IsMetadataOnly = metadataOnly;
            RepublishCount = republish;
            PublishNowCount = publishNow;
            RecreateDetectionCount = recreateDetection;
        }

        /// <summary>
        /// Update only the basic (cheap) count properties without recomputing the expensive data-driven
        /// properties. Used by SetPackage for quick count refresh.
        /// </summary>
        public void UpdateBasic(
            int totalProducts,
            int enabledProducts,
            int msi,
            int exe,
            int msp,
            int system,
            int user)
        {
            // Leaves the script, argument, category, assignment and publish counts at whatever the
            // last full Update stored, so those can lag behind these until Update runs again.
            TotalProducts = totalProducts;
            EnabledProducts = enabledProducts;
            MsiCount = msi;
            ExeCount = exe;
            MspCount = msp;
            // Same system-then-user parameter order as Update.
            SystemContextCount = system;
            UserContextCount = user;
        }
    }
}
