/*
 * Backs the sync schedule settings tab. It edits either one legacy schedule through the
 * ScheduleSettings wrapper or a list of schedule entries when the multi-schedule feature flag is
 * on, and SetSettings writes the chosen form back into CoreSettings. Unsaved edits are tracked by
 * recomputing one combined hash from the wrapper, the report settings and every entry after each
 * change. When a sync status client is present it supplies the next sync, debounced conflict
 * checks, the timeline, recent syncs and history export; without it, the next-sync text comes from
 * the local schedule service. A lock-guarded generation counter lets only the newest next-sync
 * read update the shown value. Conflict signatures drive the pre-save warning: call
 * GetNewScheduleConflictWarningAsync before saving, and AcknowledgeScheduleConflicts only after
 * the user confirms.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Reporting;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger.Extensions;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.ViewModel.ServiceStatus;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class SyncScheduleTabViewModel : ViewModelBase
    {
        // Sync reports are persisted to the registry before the completed event is published, so
        // the overlay waits briefly before reading the next scheduled sync from the service.
        private static readonly TimeSpan RegistrySettleDelay = TimeSpan.FromSeconds(3);
        // The service publishes its schedule-validation event this long after schedule changes are
        // saved, so the banner is refreshed slightly later than that.
        private static readonly TimeSpan ConflictValidationDelay = TimeSpan.FromMilliseconds(600);

        /// <summary>
        /// Age limit, in days, of the syncs loaded from the service for the Recent Syncs panel.
        /// </summary>
        private const int RecentSyncHistoryDays = 7;

        /// <summary>
        /// Count limit passed to GetSyncHistoryAsync together with RecentSyncHistoryDays when
        /// filling the Recent Syncs panel.
        /// </summary>
        private const int RecentSyncHistoryCount = 25;

        /// <summary>
        /// Cap on schedule entries. CanAddOrDuplicateScheduleEntry refuses add and duplicate once
        /// ScheduleEntries holds this many, and IsAtScheduleLimit and ScheduleLimitMessage report
        /// the same threshold to the view.
        /// </summary>
        private const int MaximumScheduleCount = 50;

        /// <summary>
        /// Limit used when building generated names. Duplicate and numbered names shorten their
        /// base so that base plus suffix stays within 64 characters. Example: a 64-character name
        /// that is duplicated keeps its first 59 characters and gains " copy".
        /// </summary>
        private const int MaxScheduleNameLength = 64;

        /// <summary>
        /// Timeline span in hours requested from the service both by the debounced conflict pass
        /// and by explicit timeline loads; 744 hours is 31 days. The chart is built once at this
        /// extent, and TimelineHours only narrows the visible window.
        /// </summary>
        private const int TimelineMaximumHours = 744;

        /// <summary>
        /// Token source of the most recent debounced conflict validation. Each new request cancels
        /// the previous one before replacing it, so only the latest edit's snapshot can reach
        /// ApplyScheduleConflicts and ApplyTimeline.
        /// </summary>
        private CancellationTokenSource _conflictValidationCts;

        private readonly IConfigMgrService _configMgrService;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IRegistry _registry;
        private readonly ISyncScheduleService _syncScheduleService;
        private readonly AlroRex.ConfigApi.Client.Interfaces.ISyncStatusClient _syncStatusClient;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IFeatureManagerService _featureManagerService;
        /// <summary>
        /// Latest settings read from the core settings service, replaced in OnCoreSettingsSaved. It
        /// is read for Intune tenants, the feature-disabled flags, conflict resource keys and the
        /// legacy template used when a schedule is added to an empty list.
        /// </summary>
        private CoreSettings _coreSettings;

        /// <summary>
        /// Next sync as the ISO string last reported by the sync status client, guarded by
        /// _nextSyncRefreshLock. NextRun prefers it whenever it parses; null means no service
        /// answer is held.
        /// </summary>
        private string _nextSyncDateIsoFromService;
        /// <summary>
        /// True when the service answered but gave no next sync, which NextRun shows as "N/A"
        /// instead of falling back to the local schedule service. It is false both when the service
        /// gave a date and when no service answer is held.
        /// </summary>
        private bool _serviceReportedNoNextSync;
        /// <summary>
        /// Generation counter for next-sync reads. Each refresh takes a new number from
        /// BeginNextSyncRefresh and may write the shared fields only while its number is still
        /// current. Example: a startup read takes 1 and a save recalculation then takes 2; when
        /// read 1 completes it sees 2 and drops its answer.
        /// </summary>
        private int _nextSyncRefreshGeneration;
        private readonly object _nextSyncRefreshLock = new object();

        /// <summary>
        /// Session state resolved from the sub-form factory in InitializeSyncActionGating. It is
        /// null when resolution fails, and IsSessionReadOnly then treats the session as writable.
        /// </summary>
        private CalteVan.Services.Interfaces.IUiSessionStateService _uiSessionState;
        /// <summary>
        /// Result of the permission check. It starts true, so Sync Now is enabled until the check
        /// completes, and it stays true when there is no permissions client, no response or an
        /// error.
        /// </summary>
        private bool _canRunServiceActions = true;

        /// <summary>
        /// Set on each reload of the schedule list. The first conflict report after the reload is
        /// taken as the acknowledged baseline, not as a new clash.
        /// </summary>
        private bool _conflictBaselinePending = true;
        /// <summary>
        /// Signature of the conflict set the user has already seen or confirmed.
        /// GetNewScheduleConflictWarningAsync returns no warning while the current signature equals
        /// it.
        /// </summary>
        private string _acknowledgedConflictSignature = string.Empty;
        /// <summary>
        /// Signature of the conflicts shown in the last pre-save warning.
        /// AcknowledgeScheduleConflicts promotes it to acknowledged, and a reload of the schedule
        /// list clears it.
        /// </summary>
        private string _pendingConflictSignature;

        public SyncScheduleTabViewModel(
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IConfigMgrService configMgrService,
            IEventAggregator eventAggregator,
            IRegistry registry,
            ISyncScheduleService syncScheduleService,
            ServiceStatusViewModel serviceStatusViewModel = null,
            AlroRex.ConfigApi.Client.Interfaces.ISyncStatusClient syncStatusClient = null,
            ILoggerFactory loggerFactory = null,
            IFeatureManagerService featureManagerService = null)
    : base(loggerFactory)
        {
            // The five required services are checked here before anything below uses them. The
            // event aggregator and the optional clients are stored without a check.
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _configMgrService = configMgrService ?? throw new ArgumentNullException(nameof(configMgrService));
            EventAggregator = eventAggregator;
            _syncScheduleService = syncScheduleService ?? throw new ArgumentNullException(nameof(syncScheduleService));
            _registry = registry ?? throw new ArgumentNullException(nameof(registry));
            // Optional: when absent the next-sync preview falls back to the schedule service.
            _syncStatusClient = syncStatusClient;
            _featureManagerService = featureManagerService;

            ServiceStatusViewModel = serviceStatusViewModel;

            // Settings are read once here, and that one snapshot seeds the feature-disabled flags,
            // the legacy editor, the report mode and time, and the schedule list, so all of them
            // start from the same state.
            _coreSettings = _coreSettingsService.GetCoreSettings();

            _wsusFeatureDisabled = _coreSettings.DisableWsusFeature;
            _sccmFeatureDisabled = _coreSettings.DisableSccmFeature;
            _intuneFeatureDisabled = _coreSettings.DisableIntuneFeature;

            // The editor works on ScheduleSettings, while ScheduleSettingsClone holds a separate
            // model with the same values. It acts as the saved baseline that
            // UpdateSyncScheduleFromSettings compares against to decide whether the legacy
            // schedule changed.
            var scheduleModel = CreateScheduleModelFromSettings(_coreSettings);

            ScheduleSettings = new SyncScheduleModelWrapper(scheduleModel);

            var scheduleSettingsClone = CloneScheduleModel(scheduleModel);
            ScheduleSettingsClone = new SyncScheduleModelWrapper(scheduleSettingsClone);

            // Subscribed only after both wrappers exist. From then on every editor change
            // recomputes the change-tracking hash and, for timing fields, raises the preview.
            ScheduleSettings.PropertyChanged += Wrapper_PropertyChanged;

            // Both feature flags are evaluated before the entries are built, because each entry
            // wrapper receives IsMspLicense. IsMultiScheduleEnabled is assigned only here, so the
            // editor mode stays fixed for the life of this view model.
            IsMultiScheduleEnabled = EvaluateMultiScheduleFlag();
            IsMspLicense = EvaluateMspLicense();
            SelectedSyncReportMode = _coreSettings.SyncReportMode;
            SyncReportDailyTime = DateTime.Today.Add(_coreSettings.SyncReportDailyTime);
            // Runs before InitializeCommands. The SelectedScheduleEntry setter it triggers uses
            // null-conditional casts, so the commands not existing yet is tolerated.
            LoadScheduleEntriesFromSettings(_coreSettings);
            LoadRecentSyncResults();
            InitializeCollections();
            UpdateConfigMgrConnectionStatus();
            UpdateSmsProviderOptionsVisibility();
            UpdateSmsProviderButtonHighlight();
            InitializeCommands();

            // The saved-settings event reloads the whole tab, and the visibility event toggles
            // entry targets without rebuilding the list.
            this.SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);
            this.SubscribeToEvent<UpdateTabVisibilityEvent>(OnTabVisibilityChanged);
            // The handler awaits OnSyncCompletedAsync, whose first step is the settle delay, so
            // the panels refresh about three seconds after the event arrives.
            this.SubscribeToEvent<AlroRex.Events.SyncCompleted>(async _ => await OnSyncCompletedAsync().ConfigureAwait(false));

            InitializeSyncActionGating();
            // Change tracking is initialised after all state has loaded, so the baseline hash
            // already includes the entries, report mode, daily time and LegacyPriorityOnly.
            // Anything set before this point counts as saved.
            InitializeChangeTracking();
            // The service read is started but not awaited, so the constructor returns before the
            // service answers and NextRun first shows the local fallback.
            InitializeNextSyncFromServiceAsync();
        }

        public IEnumerable<string> AmPmOptions { get; private set; }

        /// <summary>
        /// Toolbar state (status, last run, countdown, time since last sync). Optional.
        /// </summary>
        public ServiceStatusViewModel ServiceStatusViewModel { get; }

        private bool _canTriggerSupSync;
        public bool CanTriggerSupSync
        {
            get => _canTriggerSupSync;
            private set => SetProperty(ref _canTriggerSupSync, value);
        }

        public IEnumerable<DayOfWeek> DaysOfWeek { get; private set; }

        private bool _isConfigMgrConnected;
        public bool IsConfigMgrConnected
        {
            get => _isConfigMgrConnected;
            private set
            {
                // The button highlight follows the connection state, so it is recomputed only when
                // that state actually changes.
                if (SetProperty(ref _isConfigMgrConnected, value))
                {
                    UpdateSmsProviderButtonHighlight();
                }
            }
        }

        private bool _isSmsProviderButtonHighlighted;
        public bool IsSmsProviderButtonHighlighted
        {
            get => _isSmsProviderButtonHighlighted;
            private set => SetProperty(ref _isSmsProviderButtonHighlighted, value);
        }

        private bool _isSmsProviderOptionsVisible;
        public bool IsSmsProviderOptionsVisible
        {
            get => _isSmsProviderOptionsVisible;
            private set => SetProperty(ref _isSmsProviderOptionsVisible, value);
        }

        public string NextRunPreview
        {
            get
            {
                // The preview uses a throwaway CoreSettings built from the unsaved editor values,
                // so edits show their effect before saving without touching stored settings. A
                // DateTime.MaxValue result is how the preview reports that there is no upcoming
                // run.
                if (ScheduleSettings.ScheduleType == SyncScheduleType.Never) return "Schedule disabled";
                var testSettings = CreateCoreSettingsFromWrapper();
                var nextRun = _syncScheduleService.GetSchedulePreview(DateTime.Now, testSettings);
                return nextRun == DateTime.MaxValue ? "Not scheduled" : nextRun.ToString();
            }
        }

        public string NextRun
        {
            get
            {
                // Multi-schedule mode counts as configured when any enabled entry has a recurrence
                // type other than Never. An enabled entry with no recurrence also counts, because
                // null differs from Never.
                var multiScheduleConfigured = IsMultiScheduleEnabled && ScheduleEntries.Any(entry => entry.Enabled && entry.Recurrence?.ScheduleType != SyncScheduleType.Never);

                // "Not Configured" here needs both the legacy editor set to Never and no usable
                // multi entry. When multi-schedule is off, ScheduleEntries is ignored.
                if (ScheduleSettings.ScheduleType == SyncScheduleType.Never && !multiScheduleConfigured)
                {
                    return "Not Configured";
                }

                // Prefer the next sync reported by the service.
                if (!string.IsNullOrWhiteSpace(_nextSyncDateIsoFromService) &&
                    DateTime.TryParse(_nextSyncDateIsoFromService, null, System.Globalization.DateTimeStyles.RoundtripKind, out var serviceNext))
                {
                    return FormatNextRun(serviceNext);
                }

                // Reached only when no parsable service date is held. A service that explicitly
                // reported no next sync takes precedence over the local calculation.
                if (_serviceReportedNoNextSync)
                {
                    return "N/A";
                }

                try
                {
                    // Local fallback, used when no service answer is held, for example when there
                    // is no client or the last read failed. Errors are logged and end in "Not
                    // Configured".
                    var next = _syncScheduleService?.GetNextSyncDate();
                    if (next.HasValue)
                    {
                        return FormatNextRun(next.Value);
                    }
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning(
                        $"Could not get the next sync from the schedule service: {ex.Message}");
                }

                return "Not Configured";
            }
        }

        /// <summary>
        /// Formats the next scheduled run in the user's local time, matching the other sync
        /// timestamps shown in the dashboard and sync details.
        /// </summary>
        private static string FormatNextRun(DateTime nextRun)
        {
            // "g" is the culture's short date plus short time, without seconds.
            return nextRun.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
        }

        public SyncScheduleModelWrapper ScheduleSettings { get; }
        public SyncScheduleModelWrapper ScheduleSettingsClone { get; }
        #region Commands

        public ICommand SmsProviderConnectionCommand { get; private set; }
        public ICommand SyncNowCommand { get; private set; }
        public ICommand AddScheduleCommand { get; private set; }
        public ICommand DuplicateScheduleCommand { get; private set; }
        public ICommand RemoveScheduleCommand { get; private set; }

        public IEnumerable<WeekRankItem> WeekRanks { get; private set; }

        public IEnumerable<SeverityPriorityItem> SeverityPriorityOptions { get; private set; }

        public IEnumerable<CvePriorityItem> CveCountPriorityOptions { get; private set; }

        public IEnumerable<SyncReportModeOption> SyncReportModeOptions { get; private set; }

        public ObservableCollection<SyncScheduleEntryViewModel> ScheduleEntries { get; } = new ObservableCollection<SyncScheduleEntryViewModel>();

        public string ConfiguredCountText => $"{ScheduleEntries.Count} configured";

        public bool HasScheduleEntries => ScheduleEntries.Count > 0;

        /// <summary>
        /// True once the schedule list has reached the maximum number of schedules.
        /// </summary>
        public bool IsAtScheduleLimit => ScheduleEntries.Count >= MaximumScheduleCount;

        /// <summary>
        /// A user-facing note shown while at the schedule limit explaining why "add" is unavailable.
        /// Empty when another schedule can still be added.
        /// </summary>
        public string ScheduleLimitMessage => IsAtScheduleLimit
            ? $"Maximum of {MaximumScheduleCount} schedules reached."
            : string.Empty;

        private bool _isMultiScheduleEnabled;
        public bool IsMultiScheduleEnabled
        {
            get => _isMultiScheduleEnabled;
            private set
            {
                if (SetProperty(ref _isMultiScheduleEnabled, value))
                {
                    // Both editor visibilities follow the flag. The conflict check reruns because
                    // BuildScheduleSnapshot sends only the legacy editor's schedule in one mode
                    // and every entry in the other.
                    RaisePropertyChanged(nameof(IsLegacyScheduleEditorVisible));
                    RaisePropertyChanged(nameof(IsMultiScheduleEditorVisible));
                    ScheduleConflictValidation();
                }
            }
        }

        public bool IsLegacyScheduleEditorVisible => !IsMultiScheduleEnabled;
        public bool IsMultiScheduleEditorVisible => IsMultiScheduleEnabled;

        private bool _legacyPriorityOnly;
        public bool LegacyPriorityOnly
        {
            get => _legacyPriorityOnly;
            set
            {
                // LegacyPriorityOnly is not part of the ScheduleSettings wrapper, so changing it
                // raises no wrapper event. The hash is updated here by hand so unsaved-change
                // tracking still sees it.
                if (SetProperty(ref _legacyPriorityOnly, value))
                {
                    RaisePropertyChanged(nameof(ShowLegacyPriorityThresholds));
                    UpdateWrapperHash(CalculateWrapperHash());
                }
            }
        }

        /// <summary>
        /// The priority thresholds are shown when sync priority or only-priority-updates is on.
        /// </summary>
        public bool ShowLegacyPriorityThresholds => ScheduleSettings.EnableSyncPriority || LegacyPriorityOnly;

        private SyncScheduleEntryViewModel _selectedScheduleEntry;
        public SyncScheduleEntryViewModel SelectedScheduleEntry
        {
            get => _selectedScheduleEntry;
            set
            {
                // Duplicate needs a selection and Remove inspects the selected entry, so both
                // re-evaluate. Add does not depend on the selection.
                if (SetProperty(ref _selectedScheduleEntry, value))
                {
                    (DuplicateScheduleCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                    (RemoveScheduleCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// The latest <see cref="AlroRex.Scheduling.SyncScheduleConflict"/> batch reported by the service.
        /// </summary>
        internal IReadOnlyList<AlroRex.Scheduling.SyncScheduleConflict> LatestConflicts { get; private set; } = new List<AlroRex.Scheduling.SyncScheduleConflict>();

        private SyncReportMode _selectedSyncReportMode;
        public SyncReportMode SelectedSyncReportMode
        {
            get => _selectedSyncReportMode;
            set
            {
                // Report mode also lives outside the wrapper, so it updates the hash itself.
                // IsDailyDigestSelected is raised because it is derived from this value.
                if (SetProperty(ref _selectedSyncReportMode, value))
                {
                    RaisePropertyChanged(nameof(IsDailyDigestSelected));
                    UpdateWrapperHash(CalculateWrapperHash());
                }
            }
        }

        public bool IsDailyDigestSelected => SelectedSyncReportMode == SyncReportMode.Daily;

        /// <summary>
        /// Only the time of day matters. The date part is reset to today whenever the time is
        /// rebuilt, and only TimeOfDay is saved and hashed.
        /// </summary>
        private DateTime _syncReportDailyTime;
        public DateTime SyncReportDailyTime
        {
            get => _syncReportDailyTime;
            set
            {
                // The hour, minute and AM/PM properties are all derived from this single value, so
                // each is raised whenever it changes.
                if (SetProperty(ref _syncReportDailyTime, value))
                {
                    RaisePropertyChanged(nameof(SyncReportDailyHour));
                    RaisePropertyChanged(nameof(SyncReportDailyMinute));
                    RaisePropertyChanged(nameof(SyncReportDailyAmPmText));
                    UpdateWrapperHash(CalculateWrapperHash());
                }
            }
        }

        public int SyncReportDailyHour
        {
            get
            {
                // Converts to a 12-hour display: hour 0 shows as 12, 12 as 12, and 13 as 1.
                var hour = SyncReportDailyTime.Hour % 12;
                return hour == 0 ? 12 : hour;
            }
            set
            {
                // The entered 12-hour value keeps the current half of the day. Example: at 15:30
                // (PM), entering 3 gives 15 and entering 12 gives 12; at 09:00 (AM), entering 12
                // gives 0 and entering 7 gives 7. Minutes are kept and seconds dropped.
                var normalizedHour = SyncReportDailyTime.Hour < 12
                    ? (value == 12 ? 0 : value)
                    : (value == 12 ? 12 : value + 12);
                SyncReportDailyTime = DateTime.Today.Add(new TimeSpan(normalizedHour, SyncReportDailyTime.Minute, 0));
            }
        }

        public int SyncReportDailyMinute
        {
            get => SyncReportDailyTime.Minute;
            // Replaces the minute and keeps the hour; seconds become zero.
            set => SyncReportDailyTime = DateTime.Today.Add(new TimeSpan(SyncReportDailyTime.Hour, value, 0));
        }

        public string SyncReportDailyAmPmText
        {
            get => SyncReportDailyTime.Hour >= 12 ? "PM" : "AM";
            set
            {
                // Any value other than "AM" (case-insensitive) is treated as PM. The time moves by
                // 12 hours only when the half of the day changes: 09:15 set to "PM" becomes 21:15,
                // and setting "PM" again does nothing.
                var isAm = string.Equals(value, "AM", StringComparison.OrdinalIgnoreCase);
                var currentIsAm = SyncReportDailyTime.Hour < 12;
                if (currentIsAm != isAm)
                {
                    SyncReportDailyTime = SyncReportDailyTime.AddHours(isAm ? -12 : 12);
                }
            }
        }

        // Recent progress states

        private bool _isRecentSyncsVisible;
        public bool IsRecentSyncsVisible
        {
            get => _isRecentSyncsVisible;
            private set => SetProperty(ref _isRecentSyncsVisible, value);
        }

        /// <summary>
        /// Shown in place of the Recent Syncs list when it is empty: either no syncs have run
        /// recently, or the history is not available.
        /// </summary>
        private string _recentSyncsStatusMessage;
        public string RecentSyncsStatusMessage
        {
            get => _recentSyncsStatusMessage;
            private set => SetProperty(ref _recentSyncsStatusMessage, value);
        }

        public ObservableCollection<SyncResultViewModel> RecentSyncs { get; } = new ObservableCollection<SyncResultViewModel>();

        // Export state

        public IReadOnlyList<SyncHistoryExportOption> ExportFormatOptions { get; } = new[]
        {
            new SyncHistoryExportOption { Value = "html", DisplayName = "HTML report" },
            new SyncHistoryExportOption { Value = "json", DisplayName = "JSON" }
        };

        /// <summary>
        /// The Value strings are sent to the service as the export mode. IsExportCountVisible and
        /// IsExportRangeVisible compare against "lastN" and "range", so these values and those
        /// checks must agree.
        /// </summary>
        public IReadOnlyList<SyncHistoryExportOption> ExportModeOptions { get; } = new[]
        {
            new SyncHistoryExportOption { Value = "all", DisplayName = "All syncs" },
            new SyncHistoryExportOption { Value = "last", DisplayName = "Last sync" },
            new SyncHistoryExportOption { Value = "lastN", DisplayName = "Last X syncs" },
            new SyncHistoryExportOption { Value = "range", DisplayName = "Date range" }
        };

        /// <summary>
        /// Passed to the service as the export format and also used to pick the save dialog's
        /// extension and filter. Only "html" produces the HTML choices; any other value gets the
        /// JSON ones.
        /// </summary>
        private string _selectedExportFormat = "html";
        public string SelectedExportFormat
        {
            get => _selectedExportFormat;
            set => SetProperty(ref _selectedExportFormat, value);
        }

        private string _selectedExportMode = "all";
        public string SelectedExportMode
        {
            get => _selectedExportMode;
            set
            {
                // The mode decides which inputs are shown and whether a valid date range is
                // required, so the export command's availability is re-evaluated.
                if (SetProperty(ref _selectedExportMode, value))
                {
                    RaisePropertyChanged(nameof(IsExportCountVisible));
                    RaisePropertyChanged(nameof(IsExportRangeVisible));
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        public bool IsExportCountVisible => string.Equals(SelectedExportMode, "lastN", StringComparison.OrdinalIgnoreCase);

        public bool IsExportRangeVisible => string.Equals(SelectedExportMode, "range", StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// Maximum of the last-X-syncs slider: the number of syncs on record, capped at the
        /// export limit, and never below 1.
        /// </summary>
        public int ExportCountMaximum => Math.Max(1, Math.Min(500, _syncHistoryCount));

        private int _exportCount = 10;
        public int ExportCount
        {
            get => _exportCount;
            // Clamped on every set to the range 1 to ExportCountMaximum. Example: with 148 syncs
            // on record, 0 becomes 1 and 300 becomes 148.
            set => SetProperty(ref _exportCount, Math.Max(1, Math.Min(ExportCountMaximum, value)));
        }

        private DateTime? _exportFromDate;
        public DateTime? ExportFromDate
        {
            get => _exportFromDate;
            set
            {
                // The range check in CanExportSyncHistory reads both dates, so each date change
                // re-evaluates the export command.
                if (SetProperty(ref _exportFromDate, value))
                {
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        private DateTime? _exportToDate;
        public DateTime? ExportToDate
        {
            get => _exportToDate;
            set
            {
                if (SetProperty(ref _exportToDate, value))
                {
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        private DateTime? _exportMinDate;
        public DateTime? ExportMinDate
        {
            get => _exportMinDate;
            private set => SetProperty(ref _exportMinDate, value);
        }

        private DateTime? _exportMaxDate;
        public DateTime? ExportMaxDate
        {
            get => _exportMaxDate;
            private set => SetProperty(ref _exportMaxDate, value);
        }

        /// <summary>
        /// Number of syncs on record from the last bounds load. It drives HasSyncHistory,
        /// ExportCountMaximum and ExportSummary, and stays 0 until bounds arrive.
        /// </summary>
        private int _syncHistoryCount;
        public bool HasSyncHistory => _syncHistoryCount > 0;

        /// <summary>
        /// Date-range summary shown under the buttons when a history exists.
        /// e.g. "148 syncs on record from 3/3/2026 to 4/7/2026."
        /// </summary>
        public string ExportSummary => HasSyncHistory
            ? $"{_syncHistoryCount} sync{(_syncHistoryCount == 1 ? string.Empty : "s")} on record from {ExportMinDate:d} to {ExportMaxDate:d}."
            : "No sync history to export yet.";

        private bool _isExporting;
        public bool IsExporting
        {
            get => _isExporting;
            private set
            {
                // While this is true, CanExportSyncHistory returns false, so the command cannot
                // start a second export.
                if (SetProperty(ref _isExporting, value))
                {
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        public ICommand ExportSyncHistoryCommand { get; private set; }

        #region Timeline

        public ICommand LoadTimelineCommand { get; private set; }

        public ICommand ViewTimelineCommand { get; private set; }

        public IReadOnlyList<SyncTimelineWindowOption> TimelineWindowOptions { get; } = SyncTimelineWindowOption.All;

        /// <summary>
        /// Default visible window of 168 hours, one week.
        /// </summary>
        private int _timelineHours = 168;
        /// <summary>
        /// Width of the range shown at once, in hours. Applied to the service-rendered chart
        /// client-side — zooming never reloads.
        /// </summary>
        public int TimelineHours
        {
            get => _timelineHours;
            set
            {
                // Zooming only re-slices the chart already built and, in list view, swaps in the
                // list cached for this width.
                if (SetProperty(ref _timelineHours, value))
                {
                    RefreshTimelineSlice();
                }
            }
        }

        /// <summary>
        /// Schedule labels captured at the last ApplyTimeline. List building reads these rather
        /// than the live entries, so renames appear in the timeline only after the next load.
        /// </summary>
        private List<SyncTimelineScheduleInfo> _timelineSchedules = new List<SyncTimelineScheduleInfo>();

        private SyncTimelineChart _timelineChart = new SyncTimelineChart();
        /// <summary>
        /// The timeline as rendered by the service.
        /// </summary>
        public SyncTimelineChart TimelineChart
        {
            get => _timelineChart;
            private set
            {
                if (SetProperty(ref _timelineChart, value))
                {
                    RaisePropertyChanged(nameof(HasTimeline));
                }
            }
        }

        public List<SyncTimelineListGroup> TimelineListGroups
        {
            get => _timelineListGroups;
            private set
            {
                // TimelineListRows has no notifying setter of its own, so it is rebuilt from the
                // new groups and raised here together with HasTimelineList.
                if (SetProperty(ref _timelineListGroups, value))
                {
                    // The flat list carries the group header rows next to their entries.
                    TimelineListRows = SyncTimelineBuilder.FlattenList(value);
                    RaisePropertyChanged(nameof(TimelineListRows));
                    RaisePropertyChanged(nameof(HasTimelineList));
                }
            }
        }

        /// <summary>
        /// Flat rows (<see cref="SyncTimelineListGroup"/> and <see cref="SyncTimelineListEntry"/>)
        /// for the timeline's list view, with no nested ItemsControls.
        /// </summary>
        public List<object> TimelineListRows { get; private set; } = new List<object>();

        private List<SyncTimelineListGroup> _timelineListGroups = new List<SyncTimelineListGroup>();

        public bool HasTimelineList => TimelineListGroups != null && TimelineListGroups.Count > 0;

        private bool _isTimelineListView;
        /// <summary>
        /// Calendar view (false) or list view (true) of the timeline grid.
        /// </summary>
        public bool IsTimelineListView
        {
            get => _isTimelineListView;
            set
            {
                // Switching to list view builds or fetches the list for the current width.
                // Switching back to calendar view leaves the last list in place.
                if (SetProperty(ref _isTimelineListView, value))
                {
                    RefreshTimelineSlice();
                }
            }
        }

        /// <summary>
        /// The report-style lists of the loaded timeline, built once per window width in hours.
        /// </summary>
        private readonly Dictionary<int, List<SyncTimelineListGroup>> _timelineListCache = new Dictionary<int, List<SyncTimelineListGroup>>();

        /// <summary>
        /// The window width the shown list was built for, or -1 when it must be rebuilt — e.g. after a reload.
        /// </summary>
        private int _timelineListHours = -1;

        private string _timelineRangeText = string.Empty;
        /// <summary>
        /// The calendar dates the current window covers, e.g. "Thu 16 Apr – Wed 22 Apr".
        /// </summary>
        public string TimelineRangeText
        {
            get => _timelineRangeText;
            private set => SetProperty(ref _timelineRangeText, value);
        }

        /// <summary>
        /// Initial text, shown until the first timeline result or failure replaces it.
        /// </summary>
        private string _timelineStatusText = "Loading timeline...";
        public string TimelineStatusText
        {
            get => _timelineStatusText;
            private set => SetProperty(ref _timelineStatusText, value);
        }

        /// <summary>
        /// True only when the chart has at least one row. ApplyTimeline uses it to choose the "No
        /// enabled schedules" message.
        /// </summary>
        public bool HasTimeline => TimelineChart?.Rows != null && TimelineChart.Rows.Count > 0;

        #endregion

        protected int WrapperHashProperty => WrapperHash;

        /// <summary>
        /// Writes the editor state into the given settings, and ignores null. The wrapper's legacy
        /// fields are always applied first. Multi mode then replaces the schedule list and mirrors
        /// its first entry back over those fields, while legacy mode pushes the fields into entry
        /// zero.
        /// </summary>
        public override void SetSettings(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            // Applied first so that ApplyLegacyScheduleToFirstEntry and ApplyMultiScheduleSettings
            // see the freshly edited legacy values.
            ScheduleSettings.ApplyTo(settings);

            if (IsMultiScheduleEnabled)
            {
                ApplyMultiScheduleSettings(settings);
                return;
            }

            // The legacy editor mirrors into entry[0]. Keep it enabled and keep its missed-run flag as
            // entry-owned state; do not copy the legacy ScheduleMethod sentinel back into the entry.
            ApplyLegacyScheduleToFirstEntry(settings);
            settings.SyncReportMode = SelectedSyncReportMode;
            settings.SyncReportDailyTime = SyncReportDailyTime.TimeOfDay;
            // The priority flag and thresholds are copied from the wrapper after the recurrence
            // copy, so they overwrite what entry zero carried. When settings has no schedule list,
            // only the legacy fields are written.
            var firstEntry = settings.SyncSchedules?.FirstOrDefault();
            if (firstEntry != null)
            {
                firstEntry.Recurrence.EnableSyncPriority = ScheduleSettings.EnableSyncPriority;
                firstEntry.Recurrence.SyncPriorityMinimumSeverity = ScheduleSettings.SyncPriorityMinimumSeverity;
                firstEntry.Recurrence.SyncPriorityMinimumCveCount = ScheduleSettings.SyncPriorityMinimumCveCount;
                firstEntry.Scope = firstEntry.Scope ?? SyncScope.Full;
                firstEntry.Scope.PriorityOnly = LegacyPriorityOnly;
            }
        }

        /// <summary>
        /// Copies the legacy fields into the first schedule entry. Example: ScheduleMethod Weekly
        /// gives Enabled true and ScheduleType Weekly. Never gives Enabled false and leaves the
        /// recurrence's earlier ScheduleType unchanged, while the time, day and other fields are
        /// still copied. A missing recurrence is replaced by a new model.
        /// </summary>
        public static void ApplyLegacyScheduleToFirstEntry(CoreSettings settings)
        {
            var entry = settings?.SyncSchedules?.FirstOrDefault();
            if (entry == null)
            {
                return;
            }

            var recurrence = entry.Recurrence ?? new SyncScheduleModel();
            entry.Enabled = settings.ScheduleMethod != SyncScheduleType.Never;
            if (entry.Enabled)
            {
                recurrence.ScheduleType = settings.ScheduleMethod;
            }

            recurrence.HourlyInterval = settings.HourlyInterval;
            recurrence.ScheduleTime = settings.ScheduleTime;
            recurrence.ScheduleDay = settings.ScheduleDay;
            recurrence.ScheduleDate = settings.ScheduleDate;
            recurrence.ScheduleRank = settings.ScheduleRank;
            recurrence.OffsetDay = settings.OffsetDay;
            recurrence.AddOffsetDay = settings.AddOffsetDay;
            recurrence.RunMissedSyncOnStartup = settings.RunMissedSyncOnStartup;
            entry.RunMissedOnStartup = settings.RunMissedSyncOnStartup;
            entry.Recurrence = recurrence;
        }

        public void UpdateSyncScheduleFromSettings()
        {
            // Read before the recalculation; its ScheduleMethod and LicenseKey are what the
            // published event carries.
            var currentSettings = _coreSettingsService.GetCoreSettings();
            // In multi-schedule mode always re-publish; otherwise only when the legacy schedule changed.
            var needsUpdate = IsMultiScheduleEnabled ||
                              HasScheduleChanged(ScheduleSettingsClone.Model, ScheduleSettings.Model);

            if (needsUpdate)
            {
                // Recalculate against the service so the published NextSync is the service's
                // post-save value.
                DateTime? newNextSync;
                // With a client, the service recalculates. Without one, the local service is
                // forced to recalculate, and a null result clears its cached value so later reads
                // cannot return the old date.
                if (_syncStatusClient != null)
                {
                    newNextSync = RecalculateNextSyncFromService();
                }
                else
                {
                    newNextSync = _syncScheduleService.GetNextSyncDate(forceRecalculate: true);
                    if (newNextSync == null)
                    {
                        _syncScheduleService.ClearCachedNextSync();
                    }
                }

                // The baseline is refreshed so the next call compares against what was just
                // published; the editor itself is not reloaded.
                var newSnapshotModel = CloneScheduleModel(ScheduleSettings.Model);
                ScheduleSettingsClone.LoadFrom(newSnapshotModel);
                RaisePropertyChanged(nameof(NextRun));
                RaisePropertyChanged(nameof(NextRunPreview));

                EventAggregator.Publish(new ScheduleChangedEvent
                {
                    NextSync = newNextSync,
                    ScheduleMethod = currentSettings.ScheduleMethod,
                    LicenseKey = currentSettings.LicenseKey
                });

                // After publishing, the debounced conflict check reruns against the current editor
                // state.
                ScheduleConflictValidation();
            }
        }

        /// <summary>
        /// Asks the service to recompute the next sync from the just-saved schedule.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Critical Code Smell", "S6966:Awaitable method should be used", Justification = "Recalculation is synchronous by design — the settings panel persists the schedule to shared config only after this method returns; fire-and-forget would save the old schedule and void the published sync.")]
        private DateTime? RecalculateNextSyncFromService()
        {
            // Taking a new generation first makes any read already in flight drop its answer when
            // it completes, so an older read cannot overwrite this recalculated value.
            var refreshGeneration = BeginNextSyncRefresh();
            try
            {
                var status = _syncStatusClient.GetSyncStatusAsync(recalculateNextSync: true).GetAwaiter().GetResult();
                string nextSyncIso;

                lock (_nextSyncRefreshLock)
                {
                    // If a newer refresh started while this call was waiting, that refresh's state
                    // is kept. The stored value is still read back, so this method returns
                    // whatever is current. A null status clears the date without setting the
                    // "none" flag, which sends NextRun to its fallback.
                    if (refreshGeneration == _nextSyncRefreshGeneration)
                    {
                        _nextSyncDateIsoFromService = status?.NextSyncDateIso;
                        _serviceReportedNoNextSync = status != null && string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                    }

                    nextSyncIso = _nextSyncDateIsoFromService;
                }

                if (!string.IsNullOrWhiteSpace(nextSyncIso) &&
                    DateTime.TryParse(nextSyncIso, null,
                        System.Globalization.DateTimeStyles.RoundtripKind, out var parsed))
                {
                    return parsed;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException(
                    "while recalculating next sync from the service", ex);
            }

            // Reached on an unparsable value, no value or an error. The caller then publishes null
            // as NextSync.
            return null;
        }

        #endregion

        #region Private

        /// <summary>
        /// async void wrapper used only from the constructor. RefreshNextSyncFromServiceAsync
        /// catches its own errors inside its try block.
        /// </summary>
        private async void InitializeNextSyncFromServiceAsync()
        {
            // Shows the service's next sync when the tab opens.
            await RefreshNextSyncFromServiceAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Handles a completed sync: waits briefly so the registry writes settle, then re-reads the
        /// next scheduled sync and the recent syncs from the service.
        /// </summary>
        internal async Task OnSyncCompletedAsync()
        {
            try
            {
                // The steps run in order, so recent syncs reload only after the next-sync read has
                // finished. Any exception that escapes a step is logged and stops the remaining
                // steps.
                await Task.Delay(RegistrySettleDelay).ConfigureAwait(false);
                await RefreshNextSyncFromServiceAsync().ConfigureAwait(false);
                await LoadRecentSyncResultsAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Error during the post-sync next-sync refresh: {ex.Message}");
            }
        }

        internal async Task RefreshNextSyncFromServiceAsync()
        {
            // Without a client, no service state changes, but the UI-thread raise below still
            // runs, so NextRun is re-evaluated against the local schedule service.
            var refreshGeneration = BeginNextSyncRefresh();
            try
            {
                if (_syncStatusClient != null)
                {
                    var status = await _syncStatusClient.GetSyncStatusAsync().ConfigureAwait(false);

                    lock (_nextSyncRefreshLock)
                    {
                        if (refreshGeneration != _nextSyncRefreshGeneration)
                        {
                            // A local schedule edit changed the authoritative answer while this read
                            // was in flight. Leaving this response untouched preserves that intent.
                            return;
                        }

                        // A null status clears both fields, sending NextRun to the local fallback.
                        // A status with an empty date marks "none reported".
                        if (status != null)
                        {
                            _nextSyncDateIsoFromService = status.NextSyncDateIso;
                            _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                        }
                        else
                        {
                            _nextSyncDateIsoFromService = null;
                            _serviceReportedNoNextSync = false;
                        }
                    }
                }

                // Rebind on the UI thread. If the calculation returned nothing, NextRun falls back
                // to the schedule service.
                InvokeOnUIThread(() =>
                {
                    // The generation is checked again on the UI thread, because a newer refresh
                    // may have started between the lock above and this callback.
                    if (!IsCurrentNextSyncRefresh(refreshGeneration))
                    {
                        return;
                    }

                    RaisePropertyChanged(nameof(NextRun));
                    RaisePropertyChanged(nameof(NextRunPreview));
                });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning(
                    $"Could not read the next sync from the service after a sync: {ex.Message}");
                bool shouldRaiseFallbackChange;
                lock (_nextSyncRefreshLock)
                {
                    if (refreshGeneration != _nextSyncRefreshGeneration)
                    {
                        return;
                    }

                    // Notifications are raised only when a service value was actually dropped. If
                    // nothing was held, the text shown by NextRun cannot change.
                    shouldRaiseFallbackChange = _serviceReportedNoNextSync ||
                        !string.IsNullOrWhiteSpace(_nextSyncDateIsoFromService);
                    _nextSyncDateIsoFromService = null;
                    _serviceReportedNoNextSync = false;
                }

                if (shouldRaiseFallbackChange)
                {
                    InvokeOnUIThread(() =>
                    {
                        if (!IsCurrentNextSyncRefresh(refreshGeneration))
                        {
                            return;
                        }

                        RaisePropertyChanged(nameof(NextRun));
                        RaisePropertyChanged(nameof(NextRunPreview));
                    });
                }
            }
        }

        /// <summary>
        /// Increments under the lock, so each refresh gets a distinct and increasing number. A
        /// caller may update the shared next-sync fields only while its number is the latest.
        /// </summary>
        private int BeginNextSyncRefresh()
        {
            lock (_nextSyncRefreshLock)
            {
                return ++_nextSyncRefreshGeneration;
            }
        }

        private bool IsCurrentNextSyncRefresh(int refreshGeneration)
        {
            lock (_nextSyncRefreshLock)
            {
                return refreshGeneration == _nextSyncRefreshGeneration;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                ScheduleSettings.PropertyChanged -= Wrapper_PropertyChanged;
            }
            base.Dispose(disposing);
        }

        private SyncScheduleModel CreateScheduleModelFromSettings(CoreSettings settings)
        {
            // The priority fields prefer the first non-null entry's recurrence, because
            // SetSettings stores them there. When that entry or its recurrence is missing, they
            // fall back to the legacy values in settings.
            var firstEntry = settings.SyncSchedules?.FirstOrDefault(entry => entry != null)?.Recurrence;
            return new SyncScheduleModel
            {
                ScheduleType = settings.ScheduleMethod,
                HourlyInterval = settings.HourlyInterval,
                ScheduleTime = settings.ScheduleTime,
                ScheduleDay = settings.ScheduleDay,
                ScheduleDate = settings.ScheduleDate,
                ScheduleRank = settings.ScheduleRank,
                OffsetDay = settings.OffsetDay,
                LaunchConfigManagerSupSync = settings.LaunchConfigManagerSupSync,
                RunMissedSyncOnStartup = settings.RunMissedSyncOnStartup,
                EnableSyncPriority = firstEntry?.EnableSyncPriority ?? settings.EnableSyncPriority,
                SyncPriorityMinimumSeverity = firstEntry?.SyncPriorityMinimumSeverity ?? settings.SyncPriorityMinimumSeverity,
                SyncPriorityMinimumCveCount = firstEntry?.SyncPriorityMinimumCveCount ?? settings.SyncPriorityMinimumCveCount
            };
        }

        /// <summary>
        /// Builds a separate model instance with the same field values, so later edits to the
        /// wrapper's model do not move the baseline.
        /// </summary>
        private SyncScheduleModel CloneScheduleModel(SyncScheduleModel source) => new SyncScheduleModel
        {
            ScheduleType = source.ScheduleType,
            HourlyInterval = source.HourlyInterval,
            ScheduleTime = source.ScheduleTime,
            ScheduleDay = source.ScheduleDay,
            ScheduleDate = source.ScheduleDate,
            ScheduleRank = source.ScheduleRank,
            OffsetDay = source.OffsetDay,
            LaunchConfigManagerSupSync = source.LaunchConfigManagerSupSync,
            RunMissedSyncOnStartup = source.RunMissedSyncOnStartup,
            EnableSyncPriority = source.EnableSyncPriority,
            SyncPriorityMinimumSeverity = source.SyncPriorityMinimumSeverity,
            SyncPriorityMinimumCveCount = source.SyncPriorityMinimumCveCount
        };

        /// <summary>
        /// Adapter used for the schedule service's preview and for BuildScheduleSnapshot's legacy
        /// entry. AddOffsetDay is derived from OffsetDay: 2 gives true and 0 gives false.
        /// </summary>
        private CoreSettings CreateCoreSettingsFromWrapper() => new CoreSettings
        {
            ScheduleMethod = ScheduleSettings.ScheduleType,
            HourlyInterval = ScheduleSettings.HourlyInterval,
            ScheduleTime = ScheduleSettings.ScheduleTime,
            ScheduleDay = ScheduleSettings.ScheduleDay,
            ScheduleDate = ScheduleSettings.ScheduleDate,
            ScheduleRank = ScheduleSettings.ScheduleRank,
            OffsetDay = ScheduleSettings.OffsetDay,
            AddOffsetDay = ScheduleSettings.OffsetDay != 0,
            LaunchConfigManagerSupSync = ScheduleSettings.LaunchConfigManagerSupSync,
            RunMissedSyncOnStartup = ScheduleSettings.RunMissedSyncOnStartup,
            EnableSyncPriority = ScheduleSettings.EnableSyncPriority,
            SyncPriorityMinimumSeverity = ScheduleSettings.SyncPriorityMinimumSeverity,
            SyncPriorityMinimumCveCount = ScheduleSettings.SyncPriorityMinimumCveCount
        };

        /// <summary>
        /// Compares only the fields that matter to the new schedule type. Example: Weekly with only
        /// ScheduleDay changed is a change, but Daily with only ScheduleDay changed is not.
        /// LaunchConfigManagerSupSync and the priority settings are never compared. A type change,
        /// a null model or an unknown type always counts as changed.
        /// </summary>
        private bool HasScheduleChanged(SyncScheduleModel oldModel, SyncScheduleModel newModel)
        {
            if (oldModel == null || newModel == null) return true;
            if (oldModel.ScheduleType != newModel.ScheduleType) return true;

            switch (newModel.ScheduleType)
            {
            // Never to Never is no change, whatever the other fields hold.
            case SyncScheduleType.Never:
                return false;
            case SyncScheduleType.Hourly:
                return oldModel.HourlyInterval != newModel.HourlyInterval;
            case SyncScheduleType.Daily:
                return oldModel.ScheduleTime != newModel.ScheduleTime;
            case SyncScheduleType.Weekly:
                return oldModel.ScheduleTime != newModel.ScheduleTime || oldModel.ScheduleDay != newModel.ScheduleDay;
            case SyncScheduleType.Monthly:
                return oldModel.ScheduleTime != newModel.ScheduleTime || oldModel.ScheduleDate != newModel.ScheduleDate;
            case SyncScheduleType.DayOfTheNthWeek:
                return oldModel.ScheduleTime != newModel.ScheduleTime ||
                        oldModel.ScheduleDay != newModel.ScheduleDay ||
                        oldModel.ScheduleRank != newModel.ScheduleRank ||
                        oldModel.OffsetDay != newModel.OffsetDay;
            case SyncScheduleType.LastWeekDayOfTheMonth:
                return oldModel.ScheduleTime != newModel.ScheduleTime || oldModel.ScheduleDay != newModel.ScheduleDay;
            case SyncScheduleType.LastDayOfTheMonth:
                return oldModel.ScheduleTime != newModel.ScheduleTime;
            default:
                return true;
            }
        }

        private void ExecuteSmsProviderConnection()
        {
            // The hash is recomputed only when the dialog returns true. The connection status and
            // highlight are refreshed however the dialog closes.
            var dialog = _subFormFactory.CreateSmsProviderConnectionView().OwnedBy(this);
            var result = dialog.ShowDialog();
            if (result == true)
            {
                UpdateWrapperHash(CalculateWrapperHash());
            }
            UpdateConfigMgrConnectionStatus();
            UpdateSmsProviderButtonHighlight();
        }

        private void ExecuteSyncNow()
        {
            _uiLogger?.LogDebug("Sync Now requested; publishing SyncNowEvent.");
            // The tab does not run the sync itself; it only publishes SyncNowEvent for another
            // component to handle.
            EventAggregator?.Publish(new SyncNowEvent());
        }

        private void InitializeCollections()
        {
            DaysOfWeek = new[]
            {
                DayOfWeek.Sunday,
                DayOfWeek.Monday,
                DayOfWeek.Tuesday,
                DayOfWeek.Wednesday,
                DayOfWeek.Thursday,
                DayOfWeek.Friday,
                DayOfWeek.Saturday
            };
            // Values 0 to 4 are the ranks stored in ScheduleRank; value 4 is shown as "Last".
            WeekRanks = new[]
            {
                new WeekRankItem { Value = 0, DisplayName = "First" },
                new WeekRankItem { Value = 1, DisplayName = "Second" },
                new WeekRankItem { Value = 2, DisplayName = "Third" },
                new WeekRankItem { Value = 3, DisplayName = "Fourth" },
                new WeekRankItem { Value = 4, DisplayName = "Last" }
            };
            AmPmOptions = new[]
            {
                "AM",
                "PM"
            };
            // WsusSecurityRating.None is the "Disabled" choice for the severity threshold.
            SeverityPriorityOptions = new[]
            {
                new SeverityPriorityItem { Value = WsusSecurityRating.None, DisplayName = "Disabled" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Critical, DisplayName = "Critical only" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Important, DisplayName = "Important and above" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Moderate, DisplayName = "Moderate and above" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Low, DisplayName = "Low and above" }
            };
            // A threshold of 0 is the "Disabled" choice for the CVE count.
            CveCountPriorityOptions = new[]
            {
                new CvePriorityItem { Value = 0, DisplayName = "Disabled" },
                new CvePriorityItem { Value = 1, DisplayName = "1 or more" },
                new CvePriorityItem { Value = 3, DisplayName = "3 or more" },
                new CvePriorityItem { Value = 5, DisplayName = "5 or more" },
                new CvePriorityItem { Value = 10, DisplayName = "10 or more" }
            };
            SyncReportModeOptions = new[]
            {
                new SyncReportModeOption { Value = SyncReportMode.PerSync, DisplayName = "Per sync" },
                new SyncReportModeOption { Value = SyncReportMode.Daily, DisplayName = "Daily digest" }
            };
        }

        private void InitializeCommands()
        {
            SmsProviderConnectionCommand = new DelegateCommand(ExecuteSmsProviderConnection);
            SyncNowCommand = new DelegateCommand(ExecuteSyncNow, CanSyncNow);
            AddScheduleCommand = new DelegateCommand(AddScheduleEntry, CanAddOrDuplicateScheduleEntry);
            // Duplicate adds a selection requirement on top of the shared schedule-count limit.
            DuplicateScheduleCommand = new DelegateCommand(DuplicateSelectedScheduleEntry, () => SelectedScheduleEntry != null && CanAddOrDuplicateScheduleEntry());
            RemoveScheduleCommand = new DelegateCommand(RemoveSelectedScheduleEntry, CanRemoveSelectedScheduleEntry);
            // The async lambdas start ExportSyncHistoryAsync and LoadTimelineAsync; both methods
            // catch and report their own errors.
            ExportSyncHistoryCommand = new DelegateCommand(async () => await ExportSyncHistoryAsync(), CanExportSyncHistory);
            LoadTimelineCommand = new DelegateCommand(async () => await LoadTimelineAsync());
            // Viewing the timeline does not open a view here; it publishes a navigation event that
            // targets the timeline settings tab.
            ViewTimelineCommand = new DelegateCommand(() => EventAggregator?.Publish(new AlroRex.Events.NavigateToSettingsTabEvent(
                AlroRex.Events.NavigateToSettingsTabEvent.TargetTab.SyncTimeline)));
        }

        private void RaiseExportCanExecuteChanged()
        {
            (ExportSyncHistoryCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        private bool CanExportSyncHistory()
        {
            // Export needs history on record, no export running and a client. In range mode both
            // dates must be set and the start day must not be after the end day; times of day are
            // ignored, so the same day for both ends is allowed.
            if (!HasSyncHistory || IsExporting || _syncStatusClient == null)
            {
                return false;
            }

            if (IsExportRangeVisible)
            {
                return ExportFromDate != null && ExportToDate != null &&
                    ExportFromDate.Value.Date <= ExportToDate.Value.Date;
            }

            return true;
        }

        /// <summary>
        /// Asks the service for the export (format + selection), then hands the HTML/JSON file
        /// to the user to save.
        /// </summary>
        internal async Task ExportSyncHistoryAsync()
        {
            // The guard is repeated because this method is internal and can be called directly,
            // without the command's CanExecute check.
            if (!CanExportSyncHistory())
            {
                return;
            }

            IsExporting = true;
            // The focused element is captured so that focus can return to it after the modal
            // dialogs close.
            var focusedElement = Keyboard.FocusedElement;
            try
            {
                DateTime? fromUtc = null;
                DateTime? toUtc = null;
                if (IsExportRangeVisible)
                {
                    // Whole local days become a UTC span: the start is local midnight of the first
                    // day, and the end is the last tick before midnight after the last day.
                    // Example: choosing the same day for both gives one full local day.
                    fromUtc = DateTime.SpecifyKind(ExportFromDate.Value.Date, DateTimeKind.Local).ToUniversalTime();
                    toUtc = DateTime.SpecifyKind(ExportToDate.Value.Date.AddDays(1).AddTicks(-1), DateTimeKind.Local)
                        .ToUniversalTime();
                }

                var export = await _syncStatusClient.ExportSyncHistoryAsync(
                    SelectedExportFormat, SelectedExportMode, ExportCount, fromUtc, toUtc);

                // A null result or one with zero syncs shows a message and skips the save dialog.
                if (export == null || export.SyncCount == 0)
                {
                    MessageDialogService?.Show("No syncs match the selected range.", "Export Sync History");
                    return;
                }

                // Only "html" selects the HTML extension and filter; every other format gets the
                // JSON ones.
                var isHtml = string.Equals(SelectedExportFormat, "html", StringComparison.OrdinalIgnoreCase);
                var saveFileDialog = new Microsoft.Win32.SaveFileDialog
                {
                    FileName = export.FileName,
                    DefaultExt = isHtml ? ".html" : ".json",
                    Filter = isHtml ? "HTML report (*.html)|*.html" : "JSON file (*.json)|*.json"
                };

                if (saveFileDialog.ShowDialog() != true)
                {
                    return;
                }

                // Written as UTF-8 without a byte-order mark; File.WriteAllText replaces an
                // existing file.
                System.IO.File.WriteAllText(saveFileDialog.FileName, export.Content, new UTF8Encoding(false));
                MessageDialogService?.Show(
                    $"Exported {export.SyncCount} sync{(export.SyncCount == 1 ? string.Empty : "s")} to {saveFileDialog.FileName}.",
                    "Export Complete");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while exporting sync history", ex);
                MessageDialogService?.ShowError($"The sync history could not be exported: {ex.Message}", "Export Error");
            }
            finally
            {
                IsExporting = false;
                focusedElement?.Focus();
            }
        }

        /// <summary>
        /// Loads the Export tab's history shape (count + oldest/newest, all in UTC) from the
        /// service. A failure just leaves the defaults.
        /// </summary>
        private async Task LoadSyncHistoryBoundsAsync()
        {
            // Precondition: _syncStatusClient is non-null. The only caller,
            // LoadRecentSyncResultsAsync, returns earlier when it is null.
            SyncHistoryBounds bounds = null;
            try
            {
                bounds = await _syncStatusClient.GetSyncHistoryBoundsAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not load sync history bounds from the service: {ex.Message}");
            }

            // A failed read passes null, which ApplySyncHistoryBounds turns into the empty state
            // with export disabled.
            InvokeOnUIThread(() => ApplySyncHistoryBounds(bounds));
        }

        /// <summary>
        /// Applies the service's history bounds to the export controls: the summary and the
        /// date-range pickers (kept when in range, reset otherwise). Empty or missing history
        /// leaves the controls in their zero state — export is disabled.
        /// </summary>
        internal void ApplySyncHistoryBounds(SyncHistoryBounds bounds)
        {
            // Both timestamps are required. A positive count with a missing oldest or newest date
            // is treated as no history.
            var hasHistory = bounds != null && bounds.Count > 0 && bounds.OldestStartUtc != null && bounds.NewestStartUtc != null;
            _syncHistoryCount = hasHistory ? bounds.Count : 0;
            ExportMinDate = hasHistory ? ToLocalDate(bounds.OldestStartUtc.Value) : (DateTime?)null;
            ExportMaxDate = hasHistory ? ToLocalDate(bounds.NewestStartUtc.Value) : (DateTime?)null;
            // Existing picks are kept when they fall inside the new bounds. Otherwise the start
            // resets to the oldest date and the end to the newest. Example: with bounds from the
            // 3rd to the 7th, a stored start on the 1st becomes the 3rd.
            ExportFromDate = hasHistory && ExportFromDate != null && ExportFromDate >= ExportMinDate && ExportFromDate <= ExportMaxDate
                ? ExportFromDate
                : ExportMinDate;
            ExportToDate = hasHistory && ExportToDate != null && ExportToDate >= ExportMinDate && ExportToDate <= ExportMaxDate
                ? ExportToDate
                : ExportMaxDate;
            if (hasHistory)
            {
                // Reassigning re-clamps to the new maximum. Example: a count of 10 becomes 4 when
                // only 4 syncs are on record.
                ExportCount = _exportCount;
            }

            // These are computed from _syncHistoryCount, which has no notifying setter, so they
            // are raised by hand.
            RaisePropertyChanged(nameof(HasSyncHistory));
            RaisePropertyChanged(nameof(ExportCountMaximum));
            RaisePropertyChanged(nameof(ExportSummary));
            RaiseExportCanExecuteChanged();
        }

        /// <summary>
        /// The machine's local calendar date of a UTC instant (for the date pickers).
        /// </summary>
        private static DateTime ToLocalDate(DateTime utc)
        {
            // SpecifyKind marks the value as UTC even when it arrives unspecified, so ToLocalTime
            // always converts before the time is dropped. An instant just after midnight UTC
            // therefore falls on the previous local day in zones west of UTC.
            return DateTime.SpecifyKind(utc, DateTimeKind.Utc).ToLocalTime().Date;
        }

        /// <summary>
        /// A missing session service counts as writable.
        /// </summary>
        private bool IsSessionReadOnly => _uiSessionState?.IsReadOnly ?? false;

        /// <summary>
        /// Sync Now needs a session that is not read-only and a positive permission result;
        /// RefreshSyncActionCommand re-evaluates it when either changes.
        /// </summary>
        private bool CanSyncNow() => !IsSessionReadOnly && _canRunServiceActions;

        /// <summary>
        /// True when the Intune multi-tenancy feature is enabled; passed on to each schedule entry.
        /// </summary>
        private bool IsMspLicense { get; set; }

        private bool EvaluateMspLicense()
        {
            try
            {
                // Blocks on the feature manager. A missing manager, a null result or false all
                // count as off, because only a true result passes the check; errors are logged and
                // also count as off.
                return _featureManagerService?.GetFeatureEnablement(FeatureFlags.AllowIntuneMultitenancy).GetAwaiter().GetResult() == true;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not evaluate the Intune multi-tenancy feature flag: {ex.Message}");
                return false;
            }
        }

        private bool EvaluateMultiScheduleFlag()
        {
            try
            {
                // Same evaluation for the multi-schedule flag. It is read once, in the
                // constructor.
                return _featureManagerService?.GetFeatureEnablement(FeatureFlags.MultiSchedule).GetAwaiter().GetResult() == true;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not evaluate the MultiSchedule feature flag: {ex.Message}");
                return false;
            }
        }

        private void LoadScheduleEntriesFromSettings(CoreSettings settings)
        {
            // Remember the previously selected schedule (by id) and its position so the selection
            // survives a reload.
            Guid? previousSelectedId = SelectedScheduleEntry?.Id;
            // The position is captured before the clear, because IndexOf cannot find the old
            // wrapper afterwards.
            var previousIndex = previousSelectedId.HasValue ? ScheduleEntries.IndexOf(SelectedScheduleEntry) : -1;

            foreach (var entry in ScheduleEntries)
            {
                // Handlers are detached from the old wrappers before the clear, so discarded
                // entries stop driving hash and validation updates.
                entry.PropertyChanged -= ScheduleEntry_PropertyChanged;
            }

            ScheduleEntries.Clear();
            // Validation errors and the conflict baseline belong to the old list. The first
            // conflict report after this reload becomes the new baseline.
            ClearValidationErrors();
            _conflictBaselinePending = true;
            _pendingConflictSignature = null;

            var schedules = settings?.SyncSchedules;
            if (schedules == null || schedules.Count == 0)
            {
                // With no stored list, a single entry is built from the legacy values, so the
                // editor always has at least one entry.
                schedules = new List<SyncScheduleEntry> { CreateScheduleEntryFromLegacy(settings ?? new CoreSettings()) };
            }

            var index = 0;
            foreach (var schedule in schedules)
            {
                // The third argument is true only for the first entry. The visibility flags,
                // tenants and license flag passed in are the values current at load time;
                // visibility changes later reach entries through UpdateTargetVisibility.
                var wrapper = new SyncScheduleEntryViewModel(
                    schedule.Clone(),
                    _syncScheduleService,
                    index == 0,
                    IsWsusTargetVisible,
                    IsConfigMgrTargetVisible,
                    IsIntuneTargetVisible,
                    _coreSettings?.IntuneTenants,
                    IsMspLicense);
                wrapper.PropertyChanged += ScheduleEntry_PropertyChanged;
                ScheduleEntries.Add(wrapper);
                index++;
            }

            // Restore the previous selection by id; if that schedule is gone, fall back to its
            // former position and then to the first schedule.
            var restored = previousSelectedId.HasValue
                ? ScheduleEntries.FirstOrDefault(e => e.Id == previousSelectedId.Value)
                : null;
            if (restored == null && previousIndex >= 0 && ScheduleEntries.Count > 0)
            {
                // Example: the selected entry was at index 3, and the reloaded list has two
                // entries and lacks its id, so index 1 is selected. When nothing was selected
                // before, the first entry is selected.
                restored = ScheduleEntries[Math.Max(0, Math.Min(previousIndex, ScheduleEntries.Count - 1))];
            }
            SelectedScheduleEntry = restored ?? ScheduleEntries.FirstOrDefault();
            // Taken from the first stored entry's scope. Its setter updates the hash, and the
            // caller later resets that hash as the baseline.
            LegacyPriorityOnly = schedules.FirstOrDefault(entry => entry != null)?.Scope?.PriorityOnly ?? false;
            UpdateDuplicateNameWarnings();
            RaisePropertyChanged(nameof(ScheduleEntries));
            // RaiseScheduleCountProperties also reruns target validation and the debounced
            // conflict check for the rebuilt list.
            RaiseScheduleCountProperties();
        }

        /// <summary>
        /// Builds the single entry used when no list is stored, when a new schedule has no
        /// template, and when the legacy editor is snapshotted. It is enabled only when the
        /// schedule method is not Never.
        /// </summary>
        private SyncScheduleEntry CreateScheduleEntryFromLegacy(CoreSettings settings)
        {
            return new SyncScheduleEntry
            {
                Name = "Default schedule",
                Enabled = settings.ScheduleMethod != SyncScheduleType.Never,
                Recurrence = CreateScheduleModelFromSettings(settings),
                Scope = SyncScope.Full,
                // Carry the missed-run recovery flag through the migration so an existing
                // install keeps its behaviour.
                RunMissedOnStartup = settings.RunMissedSyncOnStartup
            };
        }

        private void ScheduleEntry_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Conflict results arrive asynchronously from the service and replace each wrapper's
            // conflict summary; treat those publications as results, not editor changes.
            if (SyncScheduleEntryViewModel.IsConflictProperty(e.PropertyName))
            {
                return;
            }

            // Only name edits can create or clear duplicate-name flags, so the warning scan runs
            // only for them.
            if (e.PropertyName == nameof(SyncScheduleEntryViewModel.Name))
            {
                UpdateDuplicateNameWarnings();
            }
            // Every editor change on an entry updates the hash, the preview, the target errors and
            // the debounced conflict check.
            UpdateWrapperHash(CalculateWrapperHash());
            RaisePropertyChanged(nameof(NextRunPreview));
            ValidateScheduleTargets();
            ScheduleConflictValidation();
        }

        private void ValidateScheduleTargets()
        {
            // A schedule limited to priority updates still needs at least one target.
            foreach (var entry in ScheduleEntries)
            {
                // PriorityOnly with no target selected is an error; in every other case null is
                // passed for the same key. Unnamed entries are called "This schedule" in the
                // message.
                string error = entry.PriorityOnly && !entry.HasTargetSelected
                    ? $"\"{(string.IsNullOrWhiteSpace(entry.Name) ? "This schedule" : entry.Name)}\" has Only priority updates selected but no target. Only priority updates narrows a schedule - it is not a target itself. Select at least one of WSUS, ConfigMgr, Intune Apps or Intune Updates."
                    : null;
                // The key is made of a category, the entry id and a field name.
                // RemoveSelectedScheduleEntry joins the same three parts with "|" when it drops a
                // removed entry's error.
                ValidateAndUpdateError("SyncSchedulePriorityTarget", entry.Id.ToString(),
                    "Target",
                    "Target", error, ValidationSeverity.Error);
            }
        }

        /// <summary>
        /// Asks the service (off the UI thread, debounced) whether any enabled schedules overlap on
        /// a shared target.
        /// </summary>
        private void ScheduleConflictValidation()
        {
            // Without a client there is no conflict or timeline data, so the conflicts last
            // applied stay in place.
            if (_syncStatusClient == null)
            {
                return;
            }

            _conflictValidationCts?.Cancel();
            var cts = new CancellationTokenSource();
            _conflictValidationCts = cts;
            // The snapshot is taken now on the calling thread, so later edits cannot alter the
            // request already in flight.
            var snapshot = BuildScheduleSnapshot();
            // Not awaited. The task ends quietly when the next call cancels it, and logs any other
            // failure itself.
            _ = ValidateScheduleConflictsAsync(snapshot, cts.Token);
        }

        /// <summary>
        /// The current editor state as model entries, in editor order.
        /// </summary>
        private List<SyncScheduleEntry> BuildScheduleSnapshot()
        {
            if (!_isMultiScheduleEnabled)
            {
                // Single-schedule mode sends the legacy editor's schedule under the first entry's id.
                var legacy = CreateScheduleEntryFromLegacy(CreateCoreSettingsFromWrapper());
                // Reusing the first entry's id lets conflict results that mention it reach the
                // first row.
                if (ScheduleEntries.Count > 0)
                {
                    legacy.Id = ScheduleEntries[0].Id;
                }

                return new List<SyncScheduleEntry> { legacy };
            }

            // Multi mode sends every entry in editor order, disabled ones included.
            return ScheduleEntries.Select(entry => entry.ToModel()).ToList();
        }

        internal async Task ValidateScheduleConflictsAsync(List<SyncScheduleEntry> snapshot, CancellationToken token)
        {
            try
            {
                // A newer edit's Cancel makes this delay throw OperationCanceledException, which
                // provides the debounce: a burst of edits sends only its last snapshot.
                await Task.Delay(ConflictValidationDelay, token);
                var conflicts = await _syncStatusClient.ValidateSchedulesAsync(snapshot, token)
                                ?? new List<AlroRex.Scheduling.SyncScheduleConflict>();
                // Checked again after the call, because cancellation can arrive after the request
                // has already completed.
                if (token.IsCancellationRequested)
                {
                    return;
                }

                InvokeOnUIThread(() => ApplyScheduleConflicts(conflicts));

                // The timeline flags its rows with the same detection, so request it from
                // this one debounced pass too.
                var timeline = await _syncStatusClient.GetTimelineAsync(snapshot, TimelineMaximumHours, token);
                if (!token.IsCancellationRequested)
                {
                    InvokeOnUIThread(() => ApplyTimeline(timeline));
                }
            }
            catch (OperationCanceledException)
            {
                // A newer edit superseded this validation; its own task handles the banner.
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Schedule conflict validation unavailable: {ex.Message}");
            }
        }

        /// <summary>
        /// Loads the schedule timeline from the service: the schedules now being edited (they
        /// may be unsaved), expanded over the server-side timeline window and rendered as a chart
        /// the view only displays.
        /// </summary>
        public async Task LoadTimelineAsync()
        {
            // Without a client only the status text changes; any chart already shown stays.
            if (_syncStatusClient == null)
            {
                TimelineStatusText = "The timeline could not be loaded from the service.";
                return;
            }

            try
            {
                TimelineStatusText = "Loading timeline...";
                var snapshot = BuildScheduleSnapshot();
                // No cancellation token, so an explicit load is neither debounced nor cancelled by
                // later edits.
                var timeline = await _syncStatusClient.GetTimelineAsync(snapshot, TimelineMaximumHours,
                    CancellationToken.None);
                InvokeOnUIThread(() => ApplyTimeline(timeline));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Schedule timeline unavailable: {ex.Message}");
                InvokeOnUIThread(() =>
                {
                    // On failure all timeline state is reset together, so the chart, list and
                    // caches never mix data from different loads.
                    _timeline = null;
                    _timelineListHours = -1;
                    _timelineListCache.Clear();
                    TimelineChart = new SyncTimelineChart();
                    TimelineListGroups = new List<SyncTimelineListGroup>();
                    TimelineStatusText = "The timeline could not be loaded from the service.";
                });
            }
        }

        private AlroRex.Scheduling.SyncScheduleTimeline _timeline;

        internal void ApplyTimeline(AlroRex.Scheduling.SyncScheduleTimeline timeline)
        {
            // The timelines' labels follow the schedules' current names and targets so the key
            // lines up with the rendered events.
            var scheduleInfo = ScheduleEntries
                .Where(entry => entry.Enabled && entry.Recurrence?.ScheduleType != SyncScheduleType.Never)
                .Select(entry => new SyncTimelineScheduleInfo
                {
                    Id = entry.Id,
                    Name = entry.Name,
                    ScopeText = entry.ScopeSummary,
                    ScheduleType = entry.Recurrence?.ScheduleType ?? SyncScheduleType.Daily,
                    OverlapBehavior = entry.OverlapBehavior,
                    NextRunText = entry.NextRunSummary
                })
                .ToList();

            // The new timeline invalidates every cached list, so the cache is cleared and -1
            // forces RefreshTimelineSlice to rebuild the list view.
            _timeline = timeline;
            // Only enabled entries whose recurrence type is not Never are labelled. An entry with
            // no recurrence passes that filter and is labelled as Daily.
            _timelineSchedules = scheduleInfo;
            _timelineListHours = -1;
            _timelineListCache.Clear();

            // Turning the timeline into a chart happens once per load, at full extent.
            TimelineChart = SyncTimelineBuilder.BuildChart(timeline, scheduleInfo);

            TimelineStatusText = HasTimeline
                ? string.Empty
                : "No enabled schedules run in this period.";

            RefreshTimelineSlice();
        }

        /// <summary>
        /// Updates the range header for the visible window and, in list view, shows the
        /// report-style list for the current window width, built once per width. Client-side work only.
        /// </summary>
        private void RefreshTimelineSlice()
        {
            // The chart counts as empty when its end is not after its start.
            if (TimelineChart == null || TimelineChart.ToLocal <= TimelineChart.FromLocal)
            {
                // No timeline data: still refresh the range header against the service window
                // rather than leaving a stale date range.
                TimelineRangeText = SyncTimelineBuilder.BuildRangeText(_timeline);
            }
            else
            {
                // GetView gives the window shown for the current width, and the range text is
                // built from that window.
                SyncTimelineLayout.GetView(TimelineChart, TimelineHours, out var windowFrom, out var windowTo);
                TimelineRangeText = SyncTimelineBuilder.BuildRangeText(windowFrom, windowTo);
            }

            // The list is rebuilt only in list view and only when the width differs from the list
            // shown. Example: switching 168, then 24, then 168 builds two lists; the third switch
            // reads the cache.
            if (IsTimelineListView && _timelineListHours != TimelineHours)
            {
                if (!_timelineListCache.TryGetValue(TimelineHours, out var listGroups))
                {
                    listGroups = SyncTimelineBuilder.BuildList(_timeline, _timelineSchedules, null, TimelineHours);
                    _timelineListCache[TimelineHours] = listGroups;
                }

                TimelineListGroups = listGroups;
                _timelineListHours = TimelineHours;
            }
        }

        internal void ApplyScheduleConflicts(IReadOnlyCollection<AlroRex.Scheduling.SyncScheduleConflict> conflicts)
        {
            // A null report is treated as empty and null items are dropped before anything else
            // reads the set.
            LatestConflicts = (conflicts ?? Array.Empty<AlroRex.Scheduling.SyncScheduleConflict>())
                .Where(c => c != null).ToList();

            // The first report in a session is the baseline: it was already on screen when the
            // user opened the window, so it never counts as a new clash.
            if (_conflictBaselinePending)
            {
                _conflictBaselinePending = false;
                _acknowledgedConflictSignature = BuildConflictSignature(LatestConflicts);
            }

            // Only enabled schedules with at least one target are considered.
            var enabled = ScheduleEntries.Where(entry => entry.Enabled && entry.HasTargetSelected).ToList();

            // Resource keys per enabled schedule, built with the service's conflict detector.
            var configuredIntuneTenants = _coreSettings?.IntuneTenants?.Select(t => t.Id).ToList();
            // Keys exist only for enabled entries with a target. Every other entry gets an empty
            // unshared-name list below.
            var keys = enabled.ToDictionary(
                entry => entry.Id,
                entry => AlroRex.Scheduling.SyncScheduleConflictDetector.BuildResourceKeys(entry.ToModel(), configuredIntuneTenants));

            foreach (var entry in ScheduleEntries)
            {
                // Each conflict matches on either side of its pair, so both schedules in a clash
                // show it.
                var entryConflicts = LatestConflicts.Where(c => c.ScheduleIdA == entry.Id || c.ScheduleIdB == entry.Id).ToList();
                // Enabled schedules that share no target with this one.
                var unsharedScheduleNames = new List<string>();
                if (keys.TryGetValue(entry.Id, out var myKeys))
                {
                    unsharedScheduleNames = enabled.Where(other =>
                        other.Id != entry.Id &&
                        AlroRex.Scheduling.SyncScheduleConflictDetector.SharedKeys(myKeys, keys[other.Id]).Count == 0)
                        .Select(other => other.Name)
                        .ToList();
                }

                // FindScheduleEntry and GoToSchedule are handed over as callbacks together with
                // this entry's conflicts and unshared names.
                entry.SetConflicts(entryConflicts, FindScheduleEntry, GoToSchedule, unsharedScheduleNames);
            }
        }

        /// <summary>
        /// Called before a save. Re-checks right away (without the typing debounce) so the
        /// warning still applies when the user saves within the debounce window, and returns a
        /// warning built from fresh data for conflicts that have not been acknowledged yet —
        /// null when there are no new conflicts.
        /// </summary>
        public async Task<string> GetNewScheduleConflictWarningAsync()
        {
            // Only multi mode with a client produces a warning; legacy mode always returns null.
            if (_syncStatusClient == null || !_isMultiScheduleEnabled)
            {
                return null;
            }

            // Starts from the last known conflicts, which are kept when the fresh check fails.
            var conflicts = LatestConflicts;
            try
            {
                // Any pending debounced check is cancelled, so it cannot apply older results after
                // this fresh one.
                _conflictValidationCts?.Cancel();
                var snapshot = ScheduleEntries.Select(entry => entry.ToModel()).ToList();
                // ConfigureAwait(true) resumes on the caller's context, so ApplyScheduleConflicts
                // runs there directly. If no report has arrived since the last reload, this fresh
                // result becomes the baseline and no warning is returned.
                var fresh = await _syncStatusClient.ValidateSchedulesAsync(snapshot, CancellationToken.None)
                    .ConfigureAwait(true);
                ApplyScheduleConflicts(fresh ?? new List<AlroRex.Scheduling.SyncScheduleConflict>());
                conflicts = LatestConflicts;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Schedule conflict check before save unavailable: {ex.Message}");
            }

            var pairs = BuildConflictSignature(conflicts);
            // No warning when there are no conflicts or when the set matches the acknowledged one.
            if (conflicts.Count == 0 ||
                string.Equals(pairs, _acknowledgedConflictSignature, StringComparison.Ordinal))
            {
                return null;
            }

            // Kept so that AcknowledgeScheduleConflicts can accept exactly the set that was warned
            // about.
            _pendingConflictSignature = pairs;
            return BuildConflictWarning(conflicts);
        }

        /// <summary>
        /// Called once the user has confirmed the save with the current conflicts: suppresses the
        /// pre-save warning until the conflicts change. Must not run for a cancelled confirmation,
        /// so the same clash warns again on the next save.
        /// </summary>
        public void AcknowledgeScheduleConflicts()
        {
            // Without a pending warning nothing changes, so a second call in a row does nothing.
            if (_pendingConflictSignature != null)
            {
                _acknowledgedConflictSignature = _pendingConflictSignature;
                _pendingConflictSignature = null;
            }
        }

        /// <summary>
        /// Canonical signature of a conflict set. Each clash is an unordered schedule-id pair, so an
        /// A/B vs B/A report difference cannot count as a new clash.
        /// </summary>
        internal static string BuildConflictSignature(IEnumerable<AlroRex.Scheduling.SyncScheduleConflict> conflicts)
        {
            // Example: ids A and B reported once as B/A and once as A/B both become "A|B", and
            // Distinct keeps one of them. The pairs are then sorted ordinally and joined with ";",
            // so the signature does not depend on report order.
            return string.Join(
                ";",
                (conflicts ?? Enumerable.Empty<AlroRex.Scheduling.SyncScheduleConflict>())
                    .Where(c => c != null)
                    .Select(c => c.ScheduleIdA.CompareTo(c.ScheduleIdB) <= 0
                        ? $"{c.ScheduleIdA}|{c.ScheduleIdB}"
                        : $"{c.ScheduleIdB}|{c.ScheduleIdA}")
                    .Distinct()
                    .OrderBy(pair => pair, StringComparer.Ordinal));
        }

        /// <summary>
        /// Builds the pre-save warning: one line per conflicting pair with the shared targets and
        /// the next overlap.
        /// </summary>
        private string BuildConflictWarning(IReadOnlyList<AlroRex.Scheduling.SyncScheduleConflict> conflicts)
        {
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            var lines = conflicts.Select(c =>
            {
                // Describe the shared resources through either schedule of the pair.
                var source = FindScheduleEntry(c.ScheduleIdA) ?? FindScheduleEntry(c.ScheduleIdB);
                // Either schedule of the pair may no longer be in the editor. When neither is
                // found, the raw resource strings are listed instead.
                var sharedNames = source != null
                    ? source.DescribeResources(c.SharedResources)
                    : string.Join(", ", c.SharedResources ?? new List<string>());
                // The overlap is shown as the culture's abbreviated weekday, day and abbreviated
                // month, followed by the short time.
                return $"- {c.ScheduleNameA} and {c.ScheduleNameB} - both use {sharedNames} - next overlap {c.FirstOverlapLocal.ToString("ddd d MMM", culture)} {c.FirstOverlapLocal.ToString("t", culture)}";
            });
            return "These schedules use the same target at the same time. They won't run together - the later one waits for the first to finish, unless it is set to skip.\n\n" +
                string.Join("\n", lines);
        }

        private SyncScheduleEntryViewModel FindScheduleEntry(Guid id)
        {
            return ScheduleEntries.FirstOrDefault(entry => entry.Id == id);
        }

        /// <summary>
        /// Selects the schedule with the given id — used by the per-row conflict indicator.
        /// </summary>
        internal void GoToSchedule(Guid id)
        {
            // An unknown id is ignored and the selection stays as it was.
            var entry = FindScheduleEntry(id);
            if (entry != null)
            {
                SelectedScheduleEntry = entry;
            }
        }

        private void AddScheduleEntry()
        {
            if (!CanAddOrDuplicateScheduleEntry())
            {
                return;
            }

            // The new schedule starts from the first entry's settings, or from a legacy-built
            // entry when the list is empty. It then gets a new id, a unique name and Enabled true,
            // and its priority is reset to off with the Critical and 1-CVE thresholds.
            var source = ScheduleEntries.FirstOrDefault()?.ToModel()
                ?? CreateScheduleEntryFromLegacy(_coreSettings);
            var model = source.Clone();
            model.Id = Guid.NewGuid();
            model.Name = GetUniqueScheduleName("New schedule");
            model.Enabled = true;
            model.Recurrence.EnableSyncPriority = false;
            model.Recurrence.SyncPriorityMinimumSeverity = WsusSecurityRating.Critical;
            model.Recurrence.SyncPriorityMinimumCveCount = 1;
            var tenants = _coreSettings?.IntuneTenants;
            // false here because only the first entry loaded from settings gets true.
            var wrapper = new SyncScheduleEntryViewModel(model, _syncScheduleService, false,
                IsWsusTargetVisible, IsConfigMgrTargetVisible, IsIntuneTargetVisible, tenants, IsMspLicense);
            wrapper.PropertyChanged += ScheduleEntry_PropertyChanged;
            ScheduleEntries.Add(wrapper);
            SelectedScheduleEntry = wrapper;
            UpdateDuplicateNameWarnings();
            RaiseScheduleCountProperties();
            UpdateWrapperHash(CalculateWrapperHash());
        }

        private void DuplicateSelectedScheduleEntry()
        {
            if (SelectedScheduleEntry == null || !CanAddOrDuplicateScheduleEntry())
            {
                return;
            }

            var model = SelectedScheduleEntry.ToModel();
            model.Id = Guid.NewGuid();

            // Build the copy name without exceeding the name limit: append " copy" to the *clamped*
            // source name and truncate the base so the suffix still fits within the limit.
            var baseName = SyncScheduleEntryViewModel.ClampName(SelectedScheduleEntry.Name) ?? string.Empty;
            var suffix = " copy";
            // Example: a 62-character name plus " copy" is 67 characters, more than 64, so the
            // base is cut to 59 characters. GetUniqueScheduleName may still add a number after
            // that.
            var fittedBase = baseName.Length + suffix.Length > MaxScheduleNameLength
                ? baseName.Substring(0, Math.Max(0, MaxScheduleNameLength - suffix.Length))
                : baseName;
            model.Name = GetUniqueScheduleName(fittedBase + suffix);

            var tenants = _coreSettings?.IntuneTenants;
            var wrapper = new SyncScheduleEntryViewModel(model, _syncScheduleService, false,
                IsWsusTargetVisible, IsConfigMgrTargetVisible, IsIntuneTargetVisible, tenants, IsMspLicense);
            wrapper.PropertyChanged += ScheduleEntry_PropertyChanged;
            ScheduleEntries.Add(wrapper);
            SelectedScheduleEntry = wrapper;
            UpdateDuplicateNameWarnings();
            RaiseScheduleCountProperties();
            UpdateWrapperHash(CalculateWrapperHash());
        }

        private bool CanRemoveSelectedScheduleEntry()
        {
            // Removal needs a selected entry whose IsPrimary is not set and at least two entries,
            // so the list is never emptied.
            return SelectedScheduleEntry != null && !SelectedScheduleEntry.IsPrimary && ScheduleEntries.Count > 1;
        }

        private void RemoveSelectedScheduleEntry()
        {
            if (!CanRemoveSelectedScheduleEntry())
            {
                return;
            }

            var index = ScheduleEntries.IndexOf(SelectedScheduleEntry);
            var removedScheduleId = SelectedScheduleEntry.Id;
            // The handler is detached before removal, so the removed wrapper stops driving
            // validation and the hash.
            SelectedScheduleEntry.PropertyChanged -= ScheduleEntry_PropertyChanged;
            ScheduleEntries.Remove(SelectedScheduleEntry);
            // Forget the removed schedule's target validation error.
            RemoveValidationError($"SyncSchedulePriorityTarget|{removedScheduleId}|Target");
            // The next selection keeps the same index, or the last entry when the removed one was
            // last. Example: removing index 2 of 3 leaves 2 entries and selects index 1.
            SelectedScheduleEntry = ScheduleEntries[Math.Max(0, Math.Min(index, ScheduleEntries.Count - 1))];
            UpdateDuplicateNameWarnings();
            RaiseScheduleCountProperties();
            UpdateWrapperHash(CalculateWrapperHash());
        }

        private bool CanAddOrDuplicateScheduleEntry()
        {
            return ScheduleEntries.Count < MaximumScheduleCount;
        }

        private void RaiseScheduleCountProperties()
        {
            RaisePropertyChanged(nameof(ConfiguredCountText));
            RaisePropertyChanged(nameof(HasScheduleEntries));
            RaisePropertyChanged(nameof(IsAtScheduleLimit));
            RaisePropertyChanged(nameof(ScheduleLimitMessage));
            (AddScheduleCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (DuplicateScheduleCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            // Every change to the count reruns target validation and the conflict check.
            ValidateScheduleTargets();
            ScheduleConflictValidation();
        }

        private string GetUniqueScheduleName(string baseName)
        {
            // Clamp the base name first; when a number suffix is needed, shorten only the base so
            // the suffix still fits within the name limit.
            baseName = SyncScheduleEntryViewModel.ClampName(baseName) ?? string.Empty;
            var candidate = baseName;
            var number = 2;
            // Case-insensitive and numbered from 2. Example: with "New schedule" and "new schedule
            // 2" taken, the result is "New schedule 3". A 64-character base with " 2" is cut to 62
            // characters.
            while (ScheduleEntries.Any(entry => string.Equals(entry.Name, candidate, StringComparison.OrdinalIgnoreCase)))
            {
                var suffix = $" {number++}";
                var fittedBase = baseName.Length + suffix.Length > MaxScheduleNameLength
                    ? baseName.Substring(0, Math.Max(0, MaxScheduleNameLength - suffix.Length))
                    : baseName;
                candidate = fittedBase + suffix;
            }
            return candidate;
        }

        private void UpdateDuplicateNameWarnings()
        {
            // Names are compared trimmed and case-insensitively, and blank names are never
            // flagged. Example: "Nightly" and " nightly" are both flagged.
            var duplicateNames = ScheduleEntries
                .GroupBy(entry => (entry.Name ?? string.Empty).Trim(), StringComparer.OrdinalIgnoreCase)
                .Where(group => !string.IsNullOrWhiteSpace(group.Key) && group.Count() > 1)
                .Select(group => group.Key)
                .ToList();

            foreach (var entry in ScheduleEntries)
            {
                entry.HasDuplicateName = duplicateNames.Any(name => string.Equals(name, (entry.Name ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase));
            }
        }

        private void ApplyMultiScheduleSettings(CoreSettings settings)
        {
            // An empty list is replaced by a legacy-built entry, so settings always receives at
            // least one schedule.
            var entries = ScheduleEntries.Select(entry => entry.ToModel()).ToList();
            if (entries.Count == 0)
            {
                entries.Add(CreateScheduleEntryFromLegacy(settings));
            }

            settings.SyncSchedules = entries;
            settings.SyncReportMode = SelectedSyncReportMode;
            settings.SyncReportDailyTime = SyncReportDailyTime.TimeOfDay;

            // Legacy scalar settings mirror the first schedule for compatibility.
            var first = entries[0];
            if (first.Recurrence != null)
            {
                // A disabled first entry is mirrored as Never, and AddOffsetDay is true only for a
                // positive offset. When the first entry has no recurrence, these fields keep the
                // values ApplyTo wrote earlier.
                settings.ScheduleMethod = first.Enabled
                    ? first.Recurrence.ScheduleType
                    : SyncScheduleType.Never;
                settings.HourlyInterval = first.Recurrence.HourlyInterval;
                settings.ScheduleTime = first.Recurrence.ScheduleTime;
                settings.ScheduleDay = first.Recurrence.ScheduleDay;
                settings.ScheduleDate = first.Recurrence.ScheduleDate;
                settings.ScheduleRank = first.Recurrence.ScheduleRank;
                settings.OffsetDay = first.Recurrence.OffsetDay;
                settings.AddOffsetDay = first.Recurrence.OffsetDay > 0;
                settings.RunMissedSyncOnStartup = first.RunMissedOnStartup;
            }
        }

        #region Target Configuration

        /// <summary>
        /// Seeded from settings, changed by tab visibility events, and passed to every entry
        /// wrapper as target visibility.
        /// </summary>
        private bool _wsusFeatureDisabled;
        private bool _sccmFeatureDisabled;
        private bool _intuneFeatureDisabled;

        // Target visibility follows the enabled features; Intune apps and updates share one flag.

        private bool IsWsusTargetVisible => !_wsusFeatureDisabled;
        private bool IsConfigMgrTargetVisible => !_sccmFeatureDisabled;
        private bool IsIntuneTargetVisible => !_intuneFeatureDisabled;

        #endregion

        #region Tab Visibility

        private void OnTabVisibilityChanged(UpdateTabVisibilityEvent @event)
        {
            if (@event == null) return;

            var hidden = !@event.IsVisible;

            // Intune apps and Intune updates share one flag, so hiding either tab hides the Intune
            // targets. An unchanged value or any other tab returns before the entries are touched.
            switch (@event.Tab)
            {
                case PelbeFen.Enums.MainFormTab.WsusUpdates:
                    if (hidden == _wsusFeatureDisabled)
                    {
                        return;
                    }
                    _wsusFeatureDisabled = hidden;
                    break;

                case PelbeFen.Enums.MainFormTab.ConfigMgrApplications:
                    if (hidden == _sccmFeatureDisabled)
                    {
                        return;
                    }
                    _sccmFeatureDisabled = hidden;
                    break;

                case PelbeFen.Enums.MainFormTab.IntuneApplications:
                case PelbeFen.Enums.MainFormTab.IntuneUpdates:
                    if (hidden == _intuneFeatureDisabled)
                    {
                        return;
                    }
                    _intuneFeatureDisabled = hidden;
                    break;

                default:
                    return;
            }

            // Existing wrappers are updated in place; the list is not rebuilt and the selection is
            // kept.
            foreach (var entry in ScheduleEntries)
            {
                entry.UpdateTargetVisibility(IsWsusTargetVisible, IsConfigMgrTargetVisible, IsIntuneTargetVisible);
            }
        }

        #endregion

        #region Recent Sync Results

        private void LoadRecentSyncResults()
        {
            // Starts the async load without awaiting it; the task catches its own errors.
            LoadRecentSyncResultsAsync();
        }

        internal async Task LoadRecentSyncResultsAsync()
        {
            if (_syncStatusClient == null)
            {
                // Without a client the panel is cleared and explained. Bounds are not loaded, so
                // export stays disabled.
                InvokeOnUIThread(() =>
                {
                    RecentSyncs.Clear();
                    IsRecentSyncsVisible = false;
                    RecentSyncsStatusMessage = "Recent sync history is not available.";
                });
                return;
            }

            try
            {
                var history = await _syncStatusClient.GetSyncHistoryAsync(
                    RecentSyncHistoryDays,
                    RecentSyncHistoryCount);
                // A null history is treated as an empty list, which shows the "No syncs" message.
                var results = history ?? new System.Collections.Generic.List<SyncResult>();

                InvokeOnUIThread(() =>
                {
                    RecentSyncs.Clear();
                    foreach (var result in results)
                    {
                        RecentSyncs.Add(new SyncResultViewModel(result));
                    }

                    IsRecentSyncsVisible = RecentSyncs.Count > 0;
                    RecentSyncsStatusMessage = RecentSyncs.Count == 0
                        ? $"No syncs have run in the last {RecentSyncHistoryDays} days."
                        : string.Empty;
                });
                // Bounds load after the list has been applied, and their failures are handled
                // inside LoadSyncHistoryBoundsAsync.
                await LoadSyncHistoryBoundsAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not load recent sync results from the service: {ex.Message}");
                InvokeOnUIThread(() =>
                {
                    RecentSyncs.Clear();
                    IsRecentSyncsVisible = false;
                    RecentSyncsStatusMessage = "Recent sync history is not available.";
                });
            }
        }

        #endregion

        private void InitializeSyncActionGating()
        {
            try
            {
                // Failure to resolve is logged, and gating then depends only on the permission
                // result.
                _uiSessionState = _subFormFactory
                    ?.Retrieve<CalteVan.Services.Interfaces.IUiSessionStateService>();
                if (_uiSessionState != null)
                {
                    // Every read-only change re-evaluates Sync Now and the toolbar's cancel
                    // permission.
                    _uiSessionState.ReadOnlyChanged += (s, e) => RefreshSyncActionCommand();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException(
                    "Failed to resolve session state service for sync-action gating", ex);
            }

            // This local evaluation only decides whether to keep the Sync Now button enabled.
            _ = EvaluateServiceActionWritePermissionAsync();
        }

        private async Task EvaluateServiceActionWritePermissionAsync()
        {
            try
            {
                var permissionsClient = _subFormFactory?
                    .Retrieve<AlroRex.ConfigApi.Client.Interfaces.IPermissionsClient>();
                if (permissionsClient == null)
                {
                    return;
                }

                var response = await permissionsClient.GetPermissionsAsync().ConfigureAwait(false);
                // Allowed when there is no response, when the user is a local admin, or when any
                // permission grants the ServiceActionWrite role (case-insensitive).
                _canRunServiceActions = response == null || response.IsLocalAdmin ||
                    response.Permissions.Any(p => p.Granted &&
                        string.Equals(p.Role, "ServiceActionWrite",
                            StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Failed to evaluate service action write permission", ex);
                // A failed check keeps service actions enabled.
                _canRunServiceActions = true;
            }
            finally
            {
                // Runs after every outcome, including the early return for a missing permissions
                // client.
                RefreshSyncActionCommand();
            }
        }

        private void RefreshSyncActionCommand()
        {
            void Refresh()
            {
                (SyncNowCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            }

            // Keep the toolbar's run actions behind the same gate.
            if (ServiceStatusViewModel != null)
            {
                // The toolbar's cancel action shares the same gate, and it is set on the calling
                // thread.
                ServiceStatusViewModel.CanCancelRuns = CanSyncNow();
            }

            // The permission continuation runs without the UI context, so CanExecuteChanged is
            // queued to the dispatcher when needed. It runs inline when there is no dispatcher or
            // when the call is already on the dispatcher thread.
            if (_uiDispatcher == null || _uiDispatcher.CheckAccess())
            {
                Refresh();
            }
            else
            {
                _uiDispatcher.BeginInvoke((Action)Refresh);
            }
        }

        /// <summary>True when this machine has the SCCM sync inbox, i.e. an on-site ConfigMgr server.</summary>
        private bool IsInstalledOnSiteServer()
        {
            try
            {
                // Reads the installation directory from the local machine hive; the machine counts
                // as a site server only when that directory contains the sync inbox folder.
                var siteServerPath = _registry.GetValueFromSubKey(
                    @"SOFTWARE\Microsoft\SMS\Setup",
                    "Installation Directory",
                    null,
                    RegistryBaseKey.LocalMachine);

                if (!string.IsNullOrEmpty(siteServerPath))
                {
                    return System.IO.Directory.Exists(System.IO.Path.Combine(siteServerPath, @"inboxes\wsyncmgr.box"));
                }
            }
            catch
            {
                // Detection is best-effort; an unreadable key just means "not detected".
            }

            return false;
        }

        #region Event Handlers

        public override async Task ReloadFromSettingsAsync()
        {
            // Reuses the saved-settings handler with an empty event, which it ignores, and then
            // awaits a fresh next-sync read.
            OnCoreSettingsSaved(new CoreSettingsSavedEvent());
            await RefreshNextSyncFromServiceAsync().ConfigureAwait(false);
        }

        private void OnCoreSettingsSaved(CoreSettingsSavedEvent @event)
        {
            // The reload order matters: fresh settings, then the feature flags, the report
            // settings, the entries and the recent syncs, then the wrapper, and only after that
            // the change-tracking baseline.
            _coreSettings = _coreSettingsService.GetCoreSettings();

            _wsusFeatureDisabled = _coreSettings.DisableWsusFeature;
            _sccmFeatureDisabled = _coreSettings.DisableSccmFeature;
            _intuneFeatureDisabled = _coreSettings.DisableIntuneFeature;
            SelectedSyncReportMode = _coreSettings.SyncReportMode;
            SyncReportDailyTime = DateTime.Today.Add(_coreSettings.SyncReportDailyTime);
            LoadScheduleEntriesFromSettings(_coreSettings);
            LoadRecentSyncResults();

            // The handler is detached during LoadFrom so the bulk load does not recompute the hash
            // once per field. The hash is computed once afterwards and the baseline reset, so a
            // reload never shows as unsaved edits.
            ScheduleSettings.PropertyChanged -= Wrapper_PropertyChanged;
            try
            {
                var scheduleModel = CreateScheduleModelFromSettings(_coreSettings);
                ScheduleSettings.LoadFrom(scheduleModel);
            }
            finally
            {
                ScheduleSettings.PropertyChanged += Wrapper_PropertyChanged;
            }

            var newHash = CalculateWrapperHash();
            UpdateWrapperHash(newHash);
            ResetWrapperChangeTracking();

            UpdateSmsProviderOptionsVisibility();
            UpdateConfigMgrConnectionStatus();
            // A disabled schedule has no next sync; don't let this re-bind fall back to a stale
            // service value.
            if (ScheduleSettings.ScheduleType == SyncScheduleType.Never)
            {
                // With enabled multi entries, NextRun then shows "N/A" until the next service read
                // replaces these values; with none, it shows "Not Configured".
                _nextSyncDateIsoFromService = null;
                _serviceReportedNoNextSync = true;
            }
            RaisePropertyChanged(nameof(NextRun));
        }

        private void UpdateConfigMgrConnectionStatus()
        {
            try
            {
                // SUP sync is allowed on a site server or when ConfigMgr is configured, even while
                // disconnected.
                IsConfigMgrConnected = _configMgrService.IsConnected();
                CanTriggerSupSync = IsInstalledOnSiteServer() || _configMgrService.IsConfigured();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning(
                    $"Could not update ConfigMgr connection status for the sync schedule tab: {ex.Message}");
                // After a failure the tab shows disconnected, and SUP sync falls back to
                // site-server detection, which has its own guard.
                IsConfigMgrConnected = false;

                try
                {
                    CanTriggerSupSync = IsInstalledOnSiteServer();
                }
                catch (Exception inboxEx)
                {
                    _uiLogger?.LogDebug(
                        $"Could not determine local ConfigMgr site-server status for SUP sync fallback: {inboxEx.Message}");
                    CanTriggerSupSync = false;
                }
            }
        }

        private void UpdateSmsProviderButtonHighlight()
        {
            // Highlight the button when not connected to help guide users
            IsSmsProviderButtonHighlighted = !IsConfigMgrConnected;
        }

        /// <summary>
        /// Follows the saved setting, not _wsusFeatureDisabled, so a tab visibility event alone
        /// does not change it.
        /// </summary>
        private void UpdateSmsProviderOptionsVisibility()
        {
            // Show SMS provider options only if WSUS is enabled (not disabled)
            IsSmsProviderOptionsVisible = !_coreSettings.DisableWsusFeature;
        }

        private void Wrapper_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Any wrapper property change, including ones that do not affect timing, recomputes
            // the hash.
            var newHash = CalculateWrapperHash();
            UpdateWrapperHash(newHash);

            if (e.PropertyName == nameof(ScheduleSettings.EnableSyncPriority))
            {
                RaisePropertyChanged(nameof(ShowLegacyPriorityThresholds));
            }

            // Only timing-related properties re-raise the preview. SUP launch, missed-run and
            // priority changes leave it unchanged.
            if (e.PropertyName == nameof(ScheduleSettings.ScheduleType) ||
                e.PropertyName == nameof(ScheduleSettings.ScheduleHour) ||
                e.PropertyName == nameof(ScheduleSettings.ScheduleMinute) ||
                e.PropertyName == nameof(ScheduleSettings.AmPmText) ||
                e.PropertyName == nameof(ScheduleSettings.ScheduleDay) ||
                e.PropertyName == nameof(ScheduleSettings.ScheduleDate) ||
                e.PropertyName == nameof(ScheduleSettings.ScheduleRank) ||
                e.PropertyName == nameof(ScheduleSettings.OffsetDay) ||
                e.PropertyName == nameof(ScheduleSettings.HourlyInterval))
            {
                RaisePropertyChanged(nameof(NextRunPreview));
            }
        }

        private void InitializeChangeTracking()
        {
            // Sets the baseline, so the current state counts as unchanged until the next edit.
            var initialHash = CalculateWrapperHash();
            UpdateWrapperHash(initialHash);
            ResetWrapperChangeTracking();
        }

        private int CalculateWrapperHash()
        {
            // Order-dependent 17/31 combination: the position of each field and of each entry
            // affects the result. Entries contribute through GetScheduleHash, so their own fields
            // count without being listed here.
            int hash = 17;

            // Include all Wrapper properties in hash calculation.
            hash = hash * 31 + ScheduleSettings.ScheduleType.GetHashCode();
            hash = hash * 31 + ScheduleSettings.HourlyInterval.GetHashCode();
            hash = hash * 31 + ScheduleSettings.ScheduleTime.GetHashCode();
            hash = hash * 31 + ScheduleSettings.ScheduleDay.GetHashCode();
            hash = hash * 31 + ScheduleSettings.ScheduleDate.GetHashCode();
            hash = hash * 31 + ScheduleSettings.ScheduleRank.GetHashCode();
            hash = hash * 31 + ScheduleSettings.OffsetDay.GetHashCode();
            hash = hash * 31 + ScheduleSettings.LaunchConfigManagerSupSync.GetHashCode();
            hash = hash * 31 + ScheduleSettings.RunMissedSyncOnStartup.GetHashCode();
            hash = hash * 31 + SelectedSyncReportMode.GetHashCode();
            hash = hash * 31 + SyncReportDailyTime.TimeOfDay.GetHashCode();
            foreach (var entry in ScheduleEntries)
            {
                hash = hash * 31 + entry.GetScheduleHash();
            }

            hash = hash * 31 + ScheduleSettings.EnableSyncPriority.GetHashCode();
            hash = hash * 31 + ScheduleSettings.SyncPriorityMinimumSeverity.GetHashCode();
            hash = hash * 31 + ScheduleSettings.SyncPriorityMinimumCveCount.GetHashCode();
            hash = hash * 31 + LegacyPriorityOnly.GetHashCode();

            return hash;
        }

        #endregion

        #endregion
    }
}
