/*
 * Gathers the license, logging, latest-information and service-status child view models for the
 * General tab, forwards settings saves to the license and logging children, and reports unsaved
 * edits through HasChanges. Change tracking hashes four values from the license and logging
 * children into one number and compares it with a baseline. The baseline is taken at construction
 * and again in ResetChangeTracking. Property changes from those two children recompute the hash
 * through the WrapperHash setter, which recomputes HasChanges.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ServiceStatus;
using velveren.Logger.Extensions;
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// ViewModel for the General Tab containing License Information and Latest NEWS/Information
    /// </summary>
    public class GeneralTabViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ILicenseService _licenseService;
        private readonly IThemeService _themeService;

        public GeneralTabViewModel(
            ILicenseService licenseService,
            ICoreSettingsService coreSettingsService,
            IThemeService themeService,
            LicenseInformationViewModel licenseInformationViewModel,
            LoggingViewModel loggingViewModel,
            LatestInformationViewModel latestInformationViewModel,
            ServiceStatusViewModel serviceStatusViewModel,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            // Every dependency except the event aggregator and logger factory is checked here, so
            // a missing one fails construction before any event is wired.
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _themeService = themeService ?? throw new ArgumentNullException(nameof(themeService));
            LicenseInformationViewModel = licenseInformationViewModel ?? throw new ArgumentNullException(nameof(licenseInformationViewModel));
            LoggingViewModel = loggingViewModel ?? throw new ArgumentNullException(nameof(loggingViewModel));
            LatestInformationViewModel = latestInformationViewModel ?? throw new ArgumentNullException(nameof(latestInformationViewModel));
            ServiceStatusViewModel = serviceStatusViewModel ?? throw new ArgumentNullException(nameof(serviceStatusViewModel));
            EventAggregator = eventAggregator;

            ToggleThemeCommand = new DelegateCommand(ToggleTheme);

            // Subscribe to child ViewModel property changes
            LicenseInformationViewModel.PropertyChanged += ChildViewModel_PropertyChanged;
            // Only these two children are watched, so edits in the latest-information or
            // service-status view models never affect HasChanges.
            LoggingViewModel.PropertyChanged += ChildViewModel_PropertyChanged;

            // This must run after the child view models are assigned, because the hash reads their
            // values.
            InitializeChangeTracking();
        }

        #region Child ViewModels

        public LicenseInformationViewModel LicenseInformationViewModel { get; }
        public LoggingViewModel LoggingViewModel { get; }
        public LatestInformationViewModel LatestInformationViewModel { get; }
        public ServiceStatusViewModel ServiceStatusViewModel { get; }

        #endregion

        #region Commands

        public ICommand ToggleThemeCommand { get; private set; }

        #endregion

        #region Private Fields (Change Tracking)

        /// <summary>
        /// Current hash of the tracked child values; _originalWrapperHash is the baseline it is
        /// compared with.
        /// </summary>
        private int _wrapperHash;
        private int _originalWrapperHash;

        #endregion

        #region Properties (Change Tracking)

        protected int WrapperHash
        {
            get => _wrapperHash;
            set
            {
                // Equal values are ignored, so repeated notifications with no real change do not
                // recompute HasChanges.
                if (_wrapperHash != value)
                {
                    _wrapperHash = value;
                    UpdateHasChanges();
                }
            }
        }

        #endregion

        #region Public Methods

        public async Task InitializeAsync()
        {
            try
            {
                // The license setup is awaited before the feed load starts; any exception from
                // either step is logged here and not passed to the caller.
                await LicenseInformationViewModel.SetupLicense();
                LatestInformationViewModel.LoadAsync();
                _uiLogger?.LogInformation("General Tab initialized successfully.");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while initializing General Tab", ex);
            }
        }

        public override async Task ReloadFromSettingsAsync()
        {
            // The license child reloads its settings first, so the initialization that follows
            // sets up the license from the reloaded values.
            await LicenseInformationViewModel.ReloadFromSettingsAsync();
            await InitializeAsync();
        }

        /// <summary>
        /// Save General Tab settings by delegating to child ViewModels
        /// </summary>
        public override void SetSettings(CoreSettings settings)
        {
            // A null argument throws before any child is touched, so no partial save can happen.
            if (settings == null)
                throw new ArgumentNullException(nameof(settings));

            try
            {
                // The license values are written before the logging values; if either throws, the
                // error is logged and rethrown so the caller sees the failed save.
                LicenseInformationViewModel.SetSettings(settings);
                LoggingViewModel.SetSettings(settings);
                _uiLogger?.LogInformation("General Tab settings saved.");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while saving General Tab settings", ex);
                throw;
            }
        }

        /// <summary>
        /// Reset change tracking after successful save
        /// </summary>
        public override void ResetChangeTracking()
        {
            // After a save, the current values become the new baseline, so only later edits mark
            // the tab as changed.
            _originalWrapperHash = _wrapperHash;
            HasChanges = false;
        }

        #endregion

        /// <summary>
        /// Cleanup child ViewModels
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Handlers are removed only on an explicit dispose, which stops the children from
            // keeping this view model alive through their events.
            if (disposing)
            {
                // Unsubscribe from events
                if (LicenseInformationViewModel != null)
                    LicenseInformationViewModel.PropertyChanged -= ChildViewModel_PropertyChanged;
                    
                if (LoggingViewModel != null)
                    LoggingViewModel.PropertyChanged -= ChildViewModel_PropertyChanged;
            }
            
            base.Dispose(disposing);
        }

        #region Private Methods

        /// <summary>
        /// Handle property changes from child ViewModels
        /// </summary>
        private void ChildViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Ignore loading/busy state changes
            if (e.PropertyName == nameof(IsLoading) || e.PropertyName == nameof(IsBusy))
                return;

            // Recalculate wrapper hash when child properties change
            WrapperHash = CalculateWrapperHash();
        }

        /// <summary>
        /// Toggle between light and dark themes
        /// </summary>
        private void ToggleTheme()
        {
            // A theme switch is not part of the tracked settings and does not change HasChanges.
            _themeService.ToggleTheme();
        }

        private void InitializeChangeTracking()
        {
            // The field is written directly and not through WrapperHash, so no HasChanges update
            // runs during construction; equal values make it start false.
            _wrapperHash = CalculateWrapperHash();
            _originalWrapperHash = _wrapperHash;
        }

        /// <summary>
        /// Recompute <see cref="HasChanges"/> from the two wrapper hashes.
        /// </summary>
        protected void UpdateHasChanges()
        {
            // Editing a value and then restoring it gives the original hash again, which clears
            // HasChanges.
            var newValue = _wrapperHash != _originalWrapperHash;
            if (HasChanges != newValue)
            {
                HasChanges = newValue;
            }
        }

        private int CalculateWrapperHash()
        {
            // Multiplication may overflow int; unchecked lets it wrap instead of throwing under
            // checked arithmetic.
            unchecked
            {
                // Each value is folded in as hash * 31 + value hash; with a null license key the
                // first step gives 17 * 31 + 0 = 527.
                var hash = 17;

                hash = (hash * 31) + (LicenseInformationViewModel.LicenseKey?.GetHashCode() ?? 0);
                hash = (hash * 31) + LicenseInformationViewModel.UseTrialCatalog.GetHashCode();

                hash = (hash * 31) + LoggingViewModel.LogMaxSize.GetHashCode();
                hash = (hash * 31) + LoggingViewModel.LogMaxCount.GetHashCode();

                return hash;
            }
        }

        #endregion
    }
}
