using AlroRex.Events;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using CalteVan.Services;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class LicenseInformationViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ILicenseService _licenseService;
        private readonly IRegistry _registryProvider;
        private readonly AlroRex.Services.Interfaces.ISyncScheduleService _syncScheduleService;
        private readonly AlroRex.ConfigApi.Client.Interfaces.ISyncStatusClient _syncStatusClient;

        /// <summary>
        /// Latest next-sync marker reported by the service, kept in a
        /// machine-readable form so the culture-formatted display doesn't corrupt it.
        /// Null = service has nothing; an empty/no-value marker = service is
        /// explicit that no next sync is planned.
        /// </summary>
        private string _nextSyncDateIsoFromService;
        private bool _serviceReportedNoNextSync;

        // Settling guard: give the agent's registry writes a beat to land
        // before we refresh the display after a completed sync.
        private static readonly TimeSpan RegistrySettleDelay = TimeSpan.FromSeconds(3);

        /// <summary>
        /// Cumulative offsets after a completed sync at which the display is refreshed
        /// again so it converges with the server's sync-count metrics. The first one
        /// is reached after the registry settle delay has already elapsed.
        /// </summary>
        private static readonly TimeSpan[] ServerRefreshDelays =
        {
            TimeSpan.FromSeconds(10),
            TimeSpan.FromSeconds(30),
            TimeSpan.FromSeconds(60),
        };

        /// <summary>
        /// Last-sync marker taken from the most recent SyncCompleted event; used
        /// when the service has no last-sync value of its own.
        /// </summary>
        private string _lastSyncDateIsoFromEvent;

        // Private fields
        private string _deviceCount;
        private string _expirationDate;
        private bool _isLimitedTrialMode;
        private bool _isSuspended;
        /// <summary>
        /// Tracks whether the user can access the trial catalog (Limited Trial License).
        /// This field caches the result of IsLimitedTrialMode to avoid repeated license service calls
        /// when users toggle the "Use Trial Catalog Mode" checkbox without clicking validate first.
        /// Set to true when license is loaded and determined to be a Limited Trial License.
        /// </summary>
        private bool _isTrialCatalogAvailable;
        private string _lastSyncDate = "N/A";
        private string _licensedTo;
        private LicenseValidationFailureTypes _licenseFailedReason;
        private string _licenseKey;
        private string _licenseStatusText;
        private string _nextSync = "N/A";
        private string _publishedAppCount = "0";
        private string _publishedCveCount = "0";
        private string _publishedUpdateCount = "0";
        private string _storedLicenseKey;
        private string _subscriptionLevel;
        private string _totalSyncs = "0";
        private bool _useTrialCatalog;
        private bool _validateButtonEnabled;
        private bool _isValidating;

        // Change-detection snapshots: record what we loaded from the
        // core-settings source of truth so save-events can tell license-relevant
        // changes (LicenseKey / UseTrialCatalog) apart from unrelated settings
        // saves (e.g. DarkMode) and avoid pointless license refreshes.
        private string _lastKnownSettingsLicenseKey;
        private bool _lastKnownSettingsUseTrialCatalog;
        private bool _hasLicenseSettingsSnapshot;

        // Constructors
        public LicenseInformationViewModel() : base()
        {
        }

        public LicenseInformationViewModel(
            ILicenseService licenseService,
            ICoreSettingsService coreSettingsService,
            IRegistry registryProvider,
            IMessageDialogService messageDialogService,
            AlroRex.Events.IEventAggregator eventAggregator,
            AlroRex.Services.Interfaces.ISyncScheduleService syncScheduleService = null,
            AlroRex.ConfigApi.Client.Interfaces.ISyncStatusClient syncStatusClient = null,
            AlroRex.Factories.ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _registryProvider = registryProvider ?? throw new ArgumentNullException(nameof(registryProvider));
            MessageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            _syncScheduleService = syncScheduleService;
            _syncStatusClient = syncStatusClient;
            EventAggregator = eventAggregator;

            // Initialize commands
            ValidateLicenseCommand = new DelegateCommand(async () => await ValidateLicenseAsync(),
                () => ValidateButtonEnabled && !_isValidating);

            UseTrialCatalogChangedCommand = new DelegateCommand(OnUseTrialCatalogChanged);

            // Subscribe to settings saved event for cross-ViewModel synchronization
            this.SubscribeToEvent<CoreSettingsSavedEvent>(async (e) => await ReloadFromSettingsAsync());

            // Sync-event wiring.
            // Refresh usage stats after a completed sync (with a settling delay so
            // the agent's registry writes have landed) and whenever the agent
            // pushes a recalculated schedule.
            this.SubscribeToEvent<SyncCompleted>(async (e) => await OnSyncCompletedAsync(e));
            this.SubscribeToEvent<ScheduleChangedEvent>(OnScheduleChanged);
            this.SubscribeToEvent<AlroRex.Events.SyncScheduleRecalculated>(OnScheduleRecalculated);

            // Initialize properties - load existing license information
            _ = LoadLicenseInformationAsync();
        }

        // Properties
        public Uri LicenseDocumentationUri { get; } = new Uri("https://docs.example/ui-docs-suspended-license", UriKind.Absolute);

        public string DeviceCount
        {
            get => _deviceCount;
            set => SetProperty(ref _deviceCount, value);
        }

        public string ExpirationDate
        {
            get => _expirationDate;
            set => SetProperty(ref _expirationDate, value);
        }

        public bool IsLimitedTrialMode
        {
            get => _isLimitedTrialMode;
            set => SetProperty(ref _isLimitedTrialMode, value);
        }

        public bool IsSuspended
        {
            get => _isSuspended;
            set => SetProperty(ref _isSuspended, value);
        }

        public bool IsTrialCatalogAvailable
        {
            // An empty key always makes the trial catalog available, whatever the cached flag
            // holds.
            get => _isTrialCatalogAvailable || string.IsNullOrEmpty(LicenseKey);
            set => SetProperty(ref _isTrialCatalogAvailable, value);
        }

        public string LastSyncDate
        {
            get => _lastSyncDate;
            set => SetProperty(ref _lastSyncDate, value);
        }

        public string LicensedTo
        {
            get => _licensedTo;
            set => SetProperty(ref _licensedTo, value);
        }

        public LicenseValidationFailureTypes LicenseFailedReason
        {
            get => _licenseFailedReason;
            set => SetProperty(ref _licenseFailedReason, value);
        }

        public string LicenseKey
        {
            get => _licenseKey;
            set
            {
                if (SetProperty(ref _licenseKey, value))
                {
                    ValidateButtonEnabled = !string.IsNullOrWhiteSpace(value);
                    RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                    // Every effective key change publishes a settings change that requires a
                    // license refresh, including the programmatic assignment in
                    // OnUseTrialCatalogChanged.
                    PublishSettingsChanged(requiresLicenseRefresh: true);
                }
            }
        }

        public string LicenseStatusText
        {
            get => _licenseStatusText;
            set => SetProperty(ref _licenseStatusText, value);
        }

        public string NextSync
        {
            get => _nextSync;
            set => SetProperty(ref _nextSync, value);
        }

        public string PublishedAppCount
        {
            get => _publishedAppCount;
            set => SetProperty(ref _publishedAppCount, value);
        }

        /// <summary>
        /// Count of recently published MS security updates (RallaTix specific).
        /// This shows the number of security updates/bulletins published by Microsoft
        /// recently that we have published to our catalog.
        /// </summary>
        public string PublishedCveCount
        {
            get => _publishedCveCount;
            set => SetProperty(ref _publishedCveCount, value);
        }

        public string PublishedUpdateCount
        {
            get => _publishedUpdateCount;
            set => SetProperty(ref _publishedUpdateCount, value);
        }

        public string SubscriptionLevel
        {
            get => _subscriptionLevel;
            set => SetProperty(ref _subscriptionLevel, value);
        }

        public string TotalSyncs
        {
            get => _totalSyncs;
            set => SetProperty(ref _totalSyncs, value);
        }

        public bool UseTrialCatalog
        {
            get => _useTrialCatalog;
            set
            {
                if (SetProperty(ref _useTrialCatalog, value))
                {
                    PublishSettingsChanged(requiresLicenseRefresh: false);
                }
            }
        }

        public ICommand UseTrialCatalogChangedCommand { get; set; }

        public bool ValidateButtonEnabled
        {
            get => _validateButtonEnabled;
            set
            {
                if (SetProperty(ref _validateButtonEnabled, value))
                {
                    (ValidateLicenseCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        public ICommand ValidateLicenseCommand { get; }

        /// <summary>
        /// Clears license usage statistics.
        /// </summary>
        public void ClearUsageStatistics()
        {
            PublishedAppCount = "0";
            PublishedUpdateCount = "0";
            PublishedCveCount = "0";
            LastSyncDate = "N/A";
            NextSync = "N/A";
            TotalSyncs = "0";
        }

        /// <summary>
        /// Returns true when the persisted core settings differ from what this
        /// ViewModel last snapshotted in <see cref="_lastKnownSettingsLicenseKey"/> /
        /// <see cref="_lastKnownSettingsUseTrialCatalog"/>.
        /// </summary>
        private bool HasLicenseRelevantSettingsChanged()
        {
            if (!_hasLicenseSettingsSnapshot)
            {
                return false;
            }

            var current = _coreSettingsService.GetCoreSettings();
            var currentKey = current?.LicenseKey;
            var currentTrial = current?.UseTrialCatalog ?? false;

            return !string.Equals(_lastKnownSettingsLicenseKey, currentKey, StringComparison.Ordinal)
                || _lastKnownSettingsUseTrialCatalog != currentTrial;
        }

        /// <summary>
        /// Reloads license settings from persisted configuration.
        /// Called when a CoreSettingsSavedEvent is published to synchronize
        /// the LicenseInformationViewModel's cached settings with the canonical source.
        ///
        /// If the save actually changed the license key or the trial-catalog toggle,
        /// the license itself is re-validated through the license service so
        /// License/Stats no longer show stale status relative to the persisted key.
        /// </summary>
        public override async Task ReloadFromSettingsAsync()
        {
            // Guard against a save executing reentrantly while our own validation
            // (which saves its own CoreSettings update) is still in flight.
            if (_isValidating)
            {
                return;
            }

            // The license is re-validated only when the key or the trial flag differs from the
            // last load. Unrelated saves only reload the display.
            if (HasLicenseRelevantSettingsChanged())
            {
                try
                {
                    // Use the service directly instead of ValidateLicenseAsync() to avoid
                    // a confirmation dialog and reentrant save loop (this handler is driven
                    // by the event the validation path itself publishes).
                    await _licenseService.ForceRefreshLicense();
                }
                catch (Exception ex)
                {
                    // License refresh is best-effort after a settings save; the
                    // status display reloads below regardless.
                    _uiLogger?.LogException("while force-refreshing license after a license-relevant settings save", ex);
                }
            }

            // Re-read license information and sync stats on every save event.
            await LoadLicenseInformationAsync();
        }

        /// <summary>
        /// Loads license information and usage statistics from the core settings
        /// and the license service.
        /// Centralized method used by constructor, ReloadFromSettingsAsync, and SetupLicense.
        /// </summary>
        public async Task LoadLicenseInformationAsync()
        {
            try
            {
                IsLoading = true;

                // The cache is reset on every load so a trial availability left over from an
                // earlier key cannot survive. Only the branches below set it back to true.
                _isTrialCatalogAvailable = false;

                // Load settings and snapshot them for change detection.
                var currentSettings = _coreSettingsService.GetCoreSettings();
                _lastKnownSettingsLicenseKey = currentSettings?.LicenseKey;
                _lastKnownSettingsUseTrialCatalog = currentSettings?.UseTrialCatalog ?? false;
                // From here on HasLicenseRelevantSettingsChanged compares against this load.
                // Before the first load it always reports no change.
                _hasLicenseSettingsSnapshot = true;

                // The sentinel key means trial mode was saved. The real key is blanked rather than
                // shown, and the trial toggle is forced on even if the stored flag disagrees.
                if (currentSettings.LicenseKey == "Limited Trial Mode Activated")
                {
                    _storedLicenseKey = string.Empty;
                    // The backing fields are written directly so the LicenseKey and
                    // UseTrialCatalog setters do not fire PublishSettingsChanged while loading.
                    // The two raises that follow then refresh the bindings without publishing.
                    _licenseKey = string.Empty;
                    _isTrialCatalogAvailable = true;
                    _useTrialCatalog = true;
                }
                else
                {
                    _storedLicenseKey = currentSettings.LicenseKey;
                    _licenseKey = currentSettings.LicenseKey;
                    _useTrialCatalog = currentSettings.UseTrialCatalog;
                }

                RaisePropertyChanged(nameof(LicenseKey));
                RaisePropertyChanged(nameof(UseTrialCatalog));

                // Fetch license information
                var license = await _licenseService.GetLicense();

                // Load usage statistics
                await LoadUsageStatisticsAsync(license);

                // Update license information display
                if (UseTrialCatalog)
                {
                    // Trial catalog always shows Limited Trial status
                    LicenseStatusText = "Trial mode enabled";
                    LicenseFailedReason = LicenseValidationFailureTypes.IsTrialCatalog | LicenseValidationFailureTypes.IsInactive;
                    SubscriptionLevel = "Trial";
                    ExpirationDate = string.Empty;
                    DeviceCount = string.Empty;
                    LicensedTo = string.Empty;
                    IsLimitedTrialMode = true;
                    IsSuspended = false;
                    ValidateButtonEnabled = false;

                    _isTrialCatalogAvailable = true;
                    RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                }
                else if (string.IsNullOrWhiteSpace(_storedLicenseKey))
                {
                    // No license key entered
                    LicenseStatusText = "No license key entered, unable to show subscription status information.";
                    LicenseFailedReason = LicenseValidationFailureTypes.NoCommercialLicense;
                    SubscriptionLevel = string.Empty;
                    ExpirationDate = string.Empty;
                    DeviceCount = string.Empty;
                    LicensedTo = string.Empty;
                    IsLimitedTrialMode = false;
                    IsSuspended = false;
                    ValidateButtonEnabled = false;

                    _isTrialCatalogAvailable = true;
                    RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                }
                else
                {
                    ValidateButtonEnabled = true;
                    if (license == null || !license.IsActive || !license.HasValidID)
                    {
                        var suspended = license?.SuspendedState == 1;
                        // Use the raw server-supplied reason so an expired license does
                        // not read identically to a wrong key. Categorize:
                        // Abort (hard), else soft/expiring. A null license (network error
                        // or 5xx) defaults to Abort so we fail closed.
                        var rawReason = license?.FailedReason ?? LicenseValidationFailureTypes.Abort;
                        // These are the reasons shown as the generic "Invalid or expired license".
                        // Any other bit, set alone or together with these, keeps the server's own
                        // description visible to the user.
                        const LicenseValidationFailureTypes hardBits = LicenseValidationFailureTypes.InvalidLicense
                            | LicenseValidationFailureTypes.NoCommercialLicense
                            | LicenseValidationFailureTypes.Error
                            | LicenseValidationFailureTypes.Abort;
                        // A reason counts as hard only when it is non-empty and every set bit is
                        // one of the hard bits. Example: Abort alone is hard, but InvalidLicense
                        // combined with WillExpire is not, because WillExpire falls outside the
                        // mask and drops through to the soft branch.
                        var isHardInvalid = rawReason != LicenseValidationFailureTypes.Default
                                            && (rawReason & ~hardBits) == 0;
                        // Suspension takes precedence over the reason classification, so a
                        // suspended license always reads as suspended, whatever the reason bits
                        // say.
                        if (suspended)
                        {
                            LicenseStatusText = "License is suspended";
                            LicenseFailedReason = LicenseValidationFailureTypes.Suspended;
                        }
                        else if (isHardInvalid)
                        {
                            LicenseStatusText = "Invalid or expired license";
                            LicenseFailedReason = LicenseValidationFailureTypes.InvalidLicense;
                        }
                        else
                        {
                            // Soft/expiring reason or unknown — show the actual
                            // description from the server, preserving precedence
                            // (Abort defaults to the generic load-error message).
                            LicenseStatusText = rawReason == LicenseValidationFailureTypes.Abort
                                ? "Error loading license information"
                                : license.GetStatusDescription();
                            LicenseFailedReason = rawReason;
                        }
                        _uiLogger?.LogDebug(
                            $"License inactive/invalid. IsActive={license?.IsActive}, HasValidID={license?.HasValidID}, "
                            + $"SuspendedState={license?.SuspendedState}, LicenseFailedReason={LicenseFailedReason}");
                        SubscriptionLevel = string.Empty;
                        ExpirationDate = string.Empty;
                        DeviceCount = string.Empty;
                        LicensedTo = string.Empty;
                        IsLimitedTrialMode = false;
                        IsSuspended = suspended;
                        RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                    }
                    else
                    {
                        SubscriptionLevel = license.SubscriptionLevel.ToString().Replace("_", " ");

                        var expirationDate = license.ExpirationDate;
                        var remainingDays = license.RemainingDays;

                        if (remainingDays < 0)
                        {
                            ExpirationDate = $"{expirationDate.ToShortDateString()} | Expired";
                        }
                        else
                        {
                            ExpirationDate = $"{expirationDate.ToShortDateString()} | {remainingDays} days";
                        }

                        if (license.DevicesCount > 0)
                        {
                            DeviceCount = license.DevicesCount.ToString("N0");
                        }
                        else
                        {
                            DeviceCount = "Unlimited";
                        }

                        LicensedTo = !string.IsNullOrWhiteSpace(license.CompanyName) ? license.CompanyName : "Not specified";

                        IsLimitedTrialMode = license.IsLimitedTrial;
                        IsSuspended = license.SuspendedState == 1;
                        if (IsLimitedTrialMode && UseTrialCatalog)
                        {
                            _isTrialCatalogAvailable = true;
                        }

                        if (IsSuspended)
                        {
                            LicenseStatusText = "License is suspended";
                            LicenseFailedReason = LicenseValidationFailureTypes.Suspended;
                        }
                        else if (remainingDays < 0)
                        {
                            LicenseStatusText = "License has expired";
                            LicenseFailedReason = LicenseValidationFailureTypes.Expired;
                        }
                        else if (remainingDays <= 30)
                        {
                            LicenseStatusText = $"License expires in {remainingDays} days";
                            LicenseFailedReason = LicenseValidationFailureTypes.WillExpire;
                        }
                        else
                        {
                            LicenseStatusText = "License is active";
                            LicenseFailedReason = LicenseValidationFailureTypes.Default;
                        }
                    }
                }
                RaisePropertyChanged(nameof(IsTrialCatalogAvailable));

            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading license information and usage statistics", ex);
                LicenseStatusText = "Error loading license information";
                LicenseFailedReason = LicenseValidationFailureTypes.Error;
                SubscriptionLevel = string.Empty;
                ExpirationDate = string.Empty;
                DeviceCount = string.Empty;
                LicensedTo = string.Empty;
                IsLimitedTrialMode = false;
                IsSuspended = false;

                // Clear usage statistics on error
                ClearUsageStatistics();

                RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
            }
            finally
            {
                IsLoading = false;
            }
        }

        public void SetSettings(CoreSettings settings)
        {
            if (settings == null)
                throw new ArgumentNullException(nameof(settings));

            // This mirrors the sentinel check in LoadLicenseInformationAsync: in trial mode the
            // sentinel string is persisted in place of the key, so a reload recognises trial mode.
            settings.LicenseKey = UseTrialCatalog ? "Limited Trial Mode Activated" : LicenseKey;
            settings.UseTrialCatalog = UseTrialCatalog;
        }

        /// <summary>
        /// Sets up the license tab.
        /// </summary>
        public async Task SetupLicense()
        {
            try
            {
                IsLoading = true;

                // Load license information and usage statistics
                await LoadLicenseInformationAsync().ConfigureAwait(false);

                _uiLogger?.LogInformation("License information and usage statistics initialized successfully.");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while initializing license information and usage statistics", ex);
                LicenseStatusText = "Error initializing license information";
                LicenseFailedReason = LicenseValidationFailureTypes.Error;

                // Clear usage statistics on error
                ClearUsageStatistics();
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        /// Sets up usage statistics for the license management tab.
        /// </summary>
        public async Task SetupUsageStatistics()
        {
            try
            {
                // Both dependencies are non-null after the main constructor, so this only matters
                // for the parameterless constructor.
                if (_licenseService == null || _registryProvider == null)
                {
                    // Set default values if dependencies are not available
                    UpdateUsageStatistics("0", "0", "0", "N/A", "N/A", "0");
                    return;
                }

                var license = await _licenseService.GetLicense().ConfigureAwait(false);

                await LoadUsageStatisticsAsync(license).ConfigureAwait(false);

                _uiLogger?.LogInformation("Usage statistics loaded successfully.");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading usage statistics", ex);

                // Clear usage statistics on error
                ClearUsageStatistics();
            }
        }

        /// <summary>
        /// Updates the usage statistics UI components with the provided values.
        /// </summary>
        /// <param name="publishedAppCount">Number of publishing apps.</param>
        /// <param name="publishedUpdateCount">Number of updates.</param>
        /// <param name="publishedCveCount">Number of RallaTix security updates.</param>
        /// <param name="lastSyncDate">Last sync date.</param>
        /// <param name="nextSync">Next sync time.</param>
        /// <param name="totalSyncs">Total sync times.</param>
        public void UpdateUsageStatistics(string publishedAppCount, string publishedUpdateCount, string publishedCveCount,
            string lastSyncDate, string nextSync, string totalSyncs)
        {
            PublishedAppCount = publishedAppCount ?? "0";
            PublishedUpdateCount = publishedUpdateCount ?? "0";
            PublishedCveCount = publishedCveCount ?? "0";
            LastSyncDate = lastSyncDate ?? "N/A";
            NextSync = nextSync ?? "N/A";
            TotalSyncs = totalSyncs ?? "0";
        }

        /// <summary>
        /// Caches the next-sync marker from a ScheduleChangedEvent in sortable "s"
        /// format and updates the display; null means no next sync.
        /// </summary>
        private void OnScheduleChanged(ScheduleChangedEvent e)
        {
            // Cache the invariant marker so later display reads can use it;
            // null = service reports no next sync.
            _nextSyncDateIsoFromService = e.NextSync?.ToString("s", CultureInfo.InvariantCulture);
            // This keeps an explicit absence apart from "not yet known". GetNextSyncDisplay then
            // shows "N/A" instead of falling back to the schedule service.
            _serviceReportedNoNextSync = e.NextSync == null;
            NextSync = e.NextSync?.ToString("g", CultureInfo.CurrentCulture) ?? "N/A";
        }

        private void OnScheduleRecalculated(SyncScheduleRecalculated e)
        {
            // An unparsable or missing marker becomes null, which OnScheduleChanged treats as the
            // service reporting no next sync.
            var parsed = DateTime.TryParse(
                e?.NextSyncDateIso,
                CultureInfo.InvariantCulture,
                DateTimeStyles.None,
                out var parsedUtc)
                ? (DateTime?)parsedUtc
                : null;

            // Schedule recalculation events may arrive on another thread, so the bound properties
            // are updated through the UI dispatcher.
            InvokeOnUIThread(() => OnScheduleChanged(new ScheduleChangedEvent
            {
                NextSync = parsed
            }));
        }

        /// <summary>
        /// Refreshes the display from the SyncCompleted marker right away, gives the
        /// agent's registry writes time to land, refreshes the sync status from the
        /// service, then reloads license information at +10s/+30s/+60s so the counts
        /// converge with the server.
        /// Best-effort — never throw into the event aggregator.
        /// </summary>
        private async Task OnSyncCompletedAsync(SyncCompleted e)
        {
            // Failures are only logged, because an exception here would surface inside the event
            // aggregator's subscriber.
            try
            {
                // Cache the "last sync" marker and prime the display BEFORE the
                // registry settle delay, so the usage stats show the new last-sync
                // datetime right away.
                if (!string.IsNullOrWhiteSpace(e?.LastSyncDateIso))
                {
                    _lastSyncDateIsoFromEvent = e.LastSyncDateIso;
                    var instantLastSync = FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                    if (instantLastSync != null)
                    {
                        LastSyncDate = instantLastSync;
                    }
                }

                // Registry settling delay.
                await Task.Delay(RegistrySettleDelay).ConfigureAwait(false);

                // Refresh the service-sync markers (next sync + last sync) so the
                // "Next Sync" / "Last Sync" display is up to date.
                await RefreshSyncStatusFromServiceAsync().ConfigureAwait(false);

                // Convergence retry at cumulative offsets of +10s, +30s and +60s,
                // counted from the start of this handler.
                var previousAbsolute = RegistrySettleDelay;
                foreach (var cumulativeDelay in ServerRefreshDelays)
                {
                    // The offsets are cumulative from the handler start, so only the difference is
                    // waited. Example: with a 3s settle delay the waits are 7s, 20s and 30s, so
                    // the reloads fall at +10s, +30s and +60s.
                    var extraDelay = cumulativeDelay - previousAbsolute;
                    // This skips the wait when an offset is not past the previous one, so a settle
                    // delay of 10s or more never produces a negative Task.Delay argument.
                    if (extraDelay > TimeSpan.Zero)
                    {
                        await Task.Delay(extraDelay).ConfigureAwait(false);
                    }

                    // After ConfigureAwait(false) this reload, and the property sets it makes, run
                    // off the UI thread.
                    await LoadLicenseInformationAsync().ConfigureAwait(false);
                    previousAbsolute = cumulativeDelay;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning("Error during post-sync refresh: " + ex.Message);
            }
        }

        /// <summary>
        /// Pulls the sync markers from the service's sync-status API and points
        /// <see cref="LastSyncDate"/> / <see cref="NextSync"/> at them, falling back to
        /// the SyncCompleted marker and the schedule service. Best-effort.
        /// </summary>
        private async Task RefreshSyncStatusFromServiceAsync()
        {
            try
            {
                var status = await FetchSyncStatusAsync().ConfigureAwait(false);
                if (status != null)
                {
                    // Capture the raw marker for the next-sync display. Empty / missing =
                    // service explicitly says no next sync is planned.
                    _nextSyncDateIsoFromService = status.NextSyncDateIso;
                    // A reachable service with an empty marker means it states there is no next
                    // sync. When the service is unreachable, the cached marker is left as it was.
                    _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                }

                // The order is the service's last-sync value, then the last SyncCompleted marker.
                // When neither exists, the current display is kept rather than reset.
                var serviceLastSync = FormatLastSyncDisplay(status?.LastSyncDateIso)
                    ?? FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                if (serviceLastSync != null)
                {
                    LastSyncDate = serviceLastSync;
                }

                NextSync = GetNextSyncDisplay();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning("Could not read sync status from service: " + ex.Message);
            }
        }

        private async Task<AlroRex.ConfigApi.DTOs.SyncStatusDto> FetchSyncStatusAsync()
        {
            if (_syncStatusClient == null)
            {
                return null;
            }

            try
            {
                return await _syncStatusClient.GetSyncStatusAsync(forceRefresh: false).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning("Could not fetch sync status from service: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the next-sync display: the service's value when it has a concrete one,
        /// "N/A" when the service reports no next sync, otherwise the schedule service's
        /// calculated next sync date.
        /// </summary>
        private string GetNextSyncDisplay()
        {
            // Service-authoritative day+time first.
            var serviceValue = FormatLastSyncDisplay(_nextSyncDateIsoFromService);
            if (serviceValue != null)
            {
                return serviceValue;
            }

            if (_serviceReportedNoNextSync)
            {
                return "N/A";
            }

            try
            {
                if (_syncScheduleService != null)
                {
                    // Jitter is off so repeated refreshes show a stable time.
                    var serviceNextSync = _syncScheduleService.GetNextSyncDate(addJitter: false);
                    if (serviceNextSync.HasValue)
                    {
                        return serviceNextSync.Value.ToLocalTime().ToString("g", CultureInfo.CurrentCulture);
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning("Could not get next sync from schedule service: " + ex.Message);
            }

            return "N/A";
        }

        /// <summary>
        /// Treat the legacy "N/A" placeholder and empty/whitespace as "no value," so
        /// callers fall through to their next source instead of showing a placeholder
        /// that is itself non-empty. Parsable dates are formatted for the current culture.
        /// </summary>
        private static string FormatLastSyncDisplay(string rawValue)
        {
            // "N/A" is matched case-insensitively, so a stored placeholder never masks a later
            // fallback source.
            if (string.IsNullOrWhiteSpace(rawValue) || string.Equals(rawValue, "N/A", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            // This parses with the current culture. Example: "2024-03-05T14:00:00" becomes
            // "05/03/2024 14:00" under en-GB. Text that cannot be parsed is returned unchanged and
            // still counts as a value.
            return DateTime.TryParse(rawValue, out var parsed)
                ? parsed.ToString("g", CultureInfo.CurrentCulture)
                : rawValue;
        }

        /// <summary>
        /// Loads and displays usage statistics from the license and the service's sync status.
        /// </summary>
        private async Task LoadUsageStatisticsAsync(TordeNia.Licensing.License license)
        {
            try
            {
                // Check if dependencies or the license are missing
                if (_licenseService == null || _registryProvider == null || license == null)
                {
                    UpdateUsageStatistics("0", "0", "0", "N/A", "N/A", "0");
                    return;
                }

                // Schedule/license statistics are service-owned; the UI only
                // displays them.

                string lastSyncDate = "N/A";
                try
                {
                    var status = await FetchSyncStatusAsync().ConfigureAwait(false);
                    if (status != null)
                    {
                        _nextSyncDateIsoFromService = status.NextSyncDateIso;
                        _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                    }

                    var serviceLastSync = FormatLastSyncDisplay(status?.LastSyncDateIso)
                        ?? FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                    if (serviceLastSync != null)
                        lastSyncDate = serviceLastSync;
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning("Could not read last sync from service: " + ex.Message);
                }

                var nextSync = GetNextSyncDisplay();

                // Counts come from the license object; last sync date/time comes
                // from the service sync-status API or the event marker.
                UpdateUsageStatistics(
                    license.PublishedApplicationCount.ToString(),
                    license.PublishedUpdateCount.ToString(),
                    license.PublishedCveCount.ToString(),
                    lastSyncDate,
                    nextSync,
                    license.TotalSyncs.ToString()
                );

                _uiLogger?.LogInformation("Usage statistics loaded successfully.");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading usage statistics", ex);

                // Clear usage statistics on error
                ClearUsageStatistics();
            }

            await Task.CompletedTask;
        }

        /// <summary>
        /// Handles the use trial catalog mode change.
        /// </summary>
        private async void OnUseTrialCatalogChanged()
        {
            if (_isValidating)
                return;

            // Check whether users can switch to trial mode

            // IsTrialCatalogAvailable returns true if cached _isTrialCatalogAvailable is true or LicenseKey is empty
            // This respects the cached value from license loading, avoiding unnecessary license service calls
            if (_isTrialCatalogAvailable || string.IsNullOrEmpty(LicenseKey))
            {
                // Ask user for confirmation when enabling trial mode (disabling doesn't require confirmation)
                if (UseTrialCatalog)
                {
                    var result = MessageDialogService.ShowWarning(
                        "Are you sure you want to enable trial catalog mode? This action will overwrite any products selected in non-trial mode.",
                        "Switch To Trial Catalog Mode?",
                        MessageDialogButton.YesNo);

                    if (result == MessageDialogResult.No)
                    {
                        // User cancelled - revert the checkbox value
                        UseTrialCatalog = false;
                        return;
                    }
                }

                var settings = _coreSettingsService.GetCoreSettings();
                settings.UseTrialCatalog = UseTrialCatalog;

                IsLoading = true;
                // This is set before the save so the CoreSettingsSavedEvent published below is
                // ignored by ReloadFromSettingsAsync while the toggle completes.
                _isValidating = true;

                try
                {
                    if (UseTrialCatalog)
                    {
                        // Update UI to show trial mode status
                        LicenseStatusText = "Trial mode enabled";
                        LicenseFailedReason = LicenseValidationFailureTypes.IsTrialCatalog | LicenseValidationFailureTypes.IsInactive;
                        SubscriptionLevel = "Trial";
                        ExpirationDate = string.Empty;
                        DeviceCount = string.Empty;
                        LicensedTo = string.Empty;
                        IsLimitedTrialMode = true;
                        IsSuspended = false;
                        ValidateButtonEnabled = false;
                    }
                    else
                    {
                        // Leaving trial mode restores the key held before trial mode. Setting
                        // LicenseKey publishes a settings change, and the key is also saved below.
                        LicenseKey = _storedLicenseKey ?? string.Empty;
                        ValidateButtonEnabled = !string.IsNullOrWhiteSpace(_storedLicenseKey);
                        settings.LicenseKey = LicenseKey;
                    }

                    // Guard the synchronous SaveCoreSettings write.
                    if (ReadOnlySessionGuard.BlockIfReadOnly(MessageDialogService, "save license settings"))
                    {
                        return;
                    }

                    _coreSettingsService.SaveCoreSettings(settings);
                    // Other ViewModels reload from this event. This instance skips it because
                    // _isValidating is still true.
                    EventAggregator.Publish<CoreSettingsSavedEvent>(new CoreSettingsSavedEvent());

                    try
                    {
                        await _licenseService.ForceRefreshLicense();
                    }
                    catch (Exception ex)
                    {
                        _uiLogger?.LogException("while force-refreshing license after trial catalog toggle", ex);
                    }
                }
                finally
                {
                    _isValidating = false;
                    IsLoading = false;
                    (ValidateLicenseCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        // Private methods
        private async Task ValidateLicenseAsync()
        {
            if (_isValidating)
                return;

            try
            {
                IsLoading = true;
                // Setting this before RequestSettingsSaveAsync makes the save's own
                // CoreSettingsSavedEvent a no-op here. The command's CanExecute also turns false.
                _isValidating = true;
                (ValidateLicenseCommand as DelegateCommand)?.RaiseCanExecuteChanged();

                var settingsSaved = await RequestSettingsSaveAsync();
                // When the save is declined or fails, the method stops without refreshing the
                // license. The finally block still clears the flags.
                if (!settingsSaved)
                {
                    return;
                }

                // This runs after the save so the refresh validates the key just persisted.
                var updatedLicense = await _licenseService.ForceRefreshLicense();

                // A trial result takes precedence, so a limited-trial license shows the trial
                // success message even if it is inactive.
                if (UseTrialCatalog || updatedLicense?.IsLimitedTrial == true)
                {
                    // Trial catalog mode enabled successfully
                    await LoadLicenseInformationAsync();
                    RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                    MessageDialogService.Show(
                        "Trial mode enabled successfully!",
                        "Trial Mode",
                        MessageDialogButton.OK);
                }
                else if (updatedLicense != null && updatedLicense.IsActive && updatedLicense.HasValidID && updatedLicense.FailedReason == LicenseValidationFailureTypes.Default)
                {
                    // License validated successfully
                    await LoadLicenseInformationAsync();
                    RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                    MessageDialogService.Show(
                        "License validated successfully!",
                        "License Validation",
                        MessageDialogButton.OK);
                }
                else
                {
                    // License validation failed
                    await LoadLicenseInformationAsync();
                    RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
                    MessageDialogService.ShowError(
                        "The license key is invalid or has expired. Please check your license key and try again.",
                        "License Validation Failed",
                        MessageDialogButton.OK);
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while validating license", ex);
                MessageDialogService.ShowError(
                    $"An error occurred while validating the license: {ex.Message}",
                    "Validation Error",
                    MessageDialogButton.OK);
            }
            finally
            {
                _isValidating = false;
                IsLoading = false;
                (ValidateLicenseCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            }
        }
    }
}
