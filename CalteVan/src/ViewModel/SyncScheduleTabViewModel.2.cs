using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Scheduling;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.Services.Interfaces;
using CalteVan.View.ConfigMgr;
using CalteVan.ViewModel.ServiceStatus;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Microsoft.Win32;
using AlroRex.Reporting;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel
{
    public class SyncScheduleTabViewModel : ViewModelBase
    {
        private const int RecentSyncHistoryDays = 7;
        private const int RecentSyncHistoryCount = 25;

        // Small window for a just-finished sync's final status writes to land before they are
        // read back.
        private static readonly TimeSpan RegistrySettleDelay = TimeSpan.FromSeconds(3);

        // Debounce before a schedule edit is validated against the service.
        private static readonly TimeSpan ConflictValidationDelay = TimeSpan.FromMilliseconds(600);

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IConfigMgrService _configMgrService;
        private readonly IRegistry _registry;
        private readonly ISyncScheduleService _syncScheduleService;
        private readonly ISyncStatusClient _syncStatusClient;
        private readonly IFeatureManagerService _featureManagerService;

        private CancellationTokenSource _conflictValidationCts;
        private IUiSessionStateService _uiSessionState;
        private SyncScheduleTimeline _timeline;
        private bool _isTimelineListView;
        private bool _canRunServiceActions = true;

        private bool _canTriggerSupSync;
        private CoreSettings _coreSettings;
        private bool _isConfigMgrConnected;
        private bool _isSmsProviderButtonHighlighted;
        private bool _isSmsProviderOptionsVisible;
        private bool _isMultiScheduleEnabled;
        private SyncScheduleEntryViewModel _selectedScheduleEntry;
        private SyncReportMode _selectedSyncReportMode;
        private DateTime _syncReportDailyTime;
        private bool _isRecentSyncsVisible;
        private string _recentSyncsStatusMessage;
        private string _selectedExportFormat = "html";
        private string _selectedExportMode = "all";
        private int _exportCount = 10;
        private DateTime? _exportFromDate;
        private DateTime? _exportToDate;
        private DateTime? _exportMinDate;
        private DateTime? _exportMaxDate;
        private int _syncHistoryCount;
        private bool _isExporting;

        /// <summary>
        /// The sync history formats offered by the export dialog.
        /// </summary>
        public IReadOnlyList<SyncHistoryExportOption> ExportFormatOptions { get; } = new[]
        {
            new SyncHistoryExportOption { Value = "html", DisplayName = "HTML report" },
            new SyncHistoryExportOption { Value = "json", DisplayName = "JSON" }
        };

        /// <summary>
        /// The sync history scopes offered by the export dialog.
        /// </summary>
        public IReadOnlyList<SyncHistoryExportOption> ExportModeOptions { get; } = new[]
        {
            new SyncHistoryExportOption { Value = "all", DisplayName = "All syncs" },
            new SyncHistoryExportOption { Value = "last", DisplayName = "Last sync" },
            new SyncHistoryExportOption { Value = "lastN", DisplayName = "Last X syncs" },
            new SyncHistoryExportOption { Value = "range", DisplayName = "Date range" }
        };

        /// <summary>
        /// The time windows a timeline chart can be narrowed to.
        /// </summary>
        public IReadOnlyList<SyncTimelineWindowOption> TimelineWindowOptions { get; } = SyncTimelineWindowOption.All;

        private int _timelineHours = 168;
        private List<SyncTimelineScheduleInfo> _timelineSchedules = new List<SyncTimelineScheduleInfo>();
        private int _timelineListHours = -1;
        private readonly Dictionary<int, List<SyncTimelineListGroup>> _timelineListCache
            = new Dictionary<int, List<SyncTimelineListGroup>>();
        private SyncTimelineChart _timelineChart = new SyncTimelineChart();
        private List<SyncTimelineListGroup> _timelineListGroups = new List<SyncTimelineListGroup>();

        /// <summary>
        /// The flattened timeline list the list view displays, rebuilt from
        /// <see cref="TimelineListGroups"/>.
        /// </summary>
        public List<object> TimelineListRows { get; private set; } = new List<object>();

        private string _timelineRangeText = string.Empty;

        private string _timelineStatusText = "Loading timeline...";

        /// <summary>
        /// The validated conflicts behind the current chart, for the overlap warning and the
        /// per-schedule warning icons. Empty until the validation round-trip returns.
        /// </summary>
        internal IReadOnlyList<SyncScheduleConflict> LatestConflicts { get; private set; }
            = new List<SyncScheduleConflict>();

        // True until the first conflict validation has landed. The first validation is the
        // existing-overlap baseline - see ApplyScheduleConflicts.
        private bool _conflictBaselinePending = true;

        // Signature of the last conflict set the user acknowledged (saved without pushback or
        // clicked "Save anyway").
        private string _acknowledgedConflictSignature = string.Empty;

        // Signature of the conflict set the most recent save attempt validated, so
        // acknowledging marks exactly what the user saw.
        private string _pendingConflictSignature;

        /// <summary>
        /// Gets the collection of schedule rows shown in the multi-schedule editor.
        /// </summary>
        public ObservableCollection<SyncScheduleEntryViewModel> ScheduleEntries { get; } = new ObservableCollection<SyncScheduleEntryViewModel>();

        /// <summary>
        /// Gets the compact list of syncs executed within the last 7 days.
        /// </summary>
        public ObservableCollection<SyncResultViewModel> RecentSyncs { get; } = new ObservableCollection<SyncResultViewModel>();

        public SyncScheduleTabViewModel(ICoreSettingsService coreSettingsService,
                        ISubFormFactory subFormFactory,
                        IConfigMgrService configMgrService,
                        IEventAggregator eventAggregator,
                        IRegistry registry,
                        ISyncScheduleService syncScheduleService,
                        ServiceStatusViewModel serviceStatusViewModel = null,
                        ISyncStatusClient syncStatusClient = null,
                        AlroRex.Factories.ILoggerFactory loggerFactory = null,
                        IFeatureManagerService featureManagerService = null)
            : base(loggerFactory)
        {
            // The event aggregator is not null-checked like the other services.
            // UpdateSyncScheduleFromSettings calls Publish without a null check.
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _configMgrService = configMgrService ?? throw new ArgumentNullException(nameof(configMgrService));
            EventAggregator = eventAggregator;
            _syncScheduleService = syncScheduleService ?? throw new ArgumentNullException(nameof(syncScheduleService));
            _registry = registry ?? throw new ArgumentNullException(nameof(registry));
            _syncStatusClient = syncStatusClient;
            _featureManagerService = featureManagerService;
            ServiceStatusViewModel = serviceStatusViewModel;

            // Settings are read once here and then re-read on every CoreSettingsSavedEvent.
            _coreSettings = _coreSettingsService.GetCoreSettings();

            var scheduleSettings = CreateScheduleModelFromSettings(_coreSettings);
            ScheduleSettings = new SyncScheduleModelWrapper(scheduleSettings);

            // Keep a detached clone as the comparison baseline so that editing the wrapper
            // model cannot silently mutate the reference used by HasScheduleChanged.
            var clonedSchedule = CloneScheduleModel(scheduleSettings);
            ScheduleSettingsClone = new SyncScheduleModelWrapper(clonedSchedule);

            ScheduleSettings.PropertyChanged += Wrapper_PropertyChanged;

            // The flag setter already queues a conflict validation, but that validation sees an
            // empty row list, because the rows are loaded a few lines later.
            IsMultiScheduleEnabled = EvaluateMultiScheduleFlag();
            IsMspLicense = EvaluateMspLicense();
            SelectedSyncReportMode = _coreSettings.SyncReportMode;
            SyncReportDailyTime = DateTime.Today.Add(_coreSettings.SyncReportDailyTime);

            // The rows must exist before change tracking is initialised, because the initial hash
            // includes each row.
            LoadScheduleEntriesFromSettings(_coreSettings);
            LoadRecentSyncResults();

            InitializeCollections();
            UpdateConfigMgrConnectionStatus();
            UpdateSmsProviderOptionsVisibility();
            UpdateSmsProviderButtonHighlight();
            InitializeCommands();

            SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);

            SubscribeToEvent<SyncCompleted>(async _ => await OnSyncCompletedAsync().ConfigureAwait(false));

            InitializeSyncActionGating();

            // Initialize change tracking
            InitializeChangeTracking();

            // Fetch the authoritative next-sync time from the service on startup so that
            // the UI shows the correct value immediately rather than waiting for a manual
            // refresh. Runs fire-and-forget.
            InitializeNextSyncFromServiceAsync();

        }

        public IEnumerable<string> AmPmOptions { get; private set; }

        public ServiceStatusViewModel ServiceStatusViewModel { get; }

        public bool CanTriggerSupSync
        {
            get { return _canTriggerSupSync; }
            private set { SetProperty(ref _canTriggerSupSync, value); }
        }

        public IEnumerable<DayOfWeek> DaysOfWeek { get; private set; }

        public bool IsConfigMgrConnected
        {
            get { return _isConfigMgrConnected; }
            private set
            {
                if (SetProperty(ref _isConfigMgrConnected, value))
                {
                    UpdateSmsProviderButtonHighlight();
                }
            }
        }

        public bool IsSmsProviderButtonHighlighted
        {
            get { return _isSmsProviderButtonHighlighted; }
            private set { SetProperty(ref _isSmsProviderButtonHighlighted, value); }
        }

        public bool IsSmsProviderOptionsVisible
        {
            get { return _isSmsProviderOptionsVisible; }
            private set { SetProperty(ref _isSmsProviderOptionsVisible, value); }
        }

        // Authoritative next-sync time loaded from the service, in addition to a local preview.
        private string _nextSyncDateIsoFromService;
        private bool _serviceReportedNoNextSync;

        /// <summary>
        /// The next-run text calculated locally from the settings being edited.
        /// </summary>
        public string NextRunPreview
        {
            get
            {
                if (ScheduleSettings.ScheduleType == SyncScheduleType.Off)
                {
                    return "Schedule disabled";
                }

                var settings = CreateCoreSettingsFromWrapper();
                var nextSync = _syncScheduleService.GetSchedulePreview(DateTime.Now, settings);

                // DateTime.MaxValue is the preview service's result for "no run", so it is never
                // shown as a date.
                if (nextSync != DateTime.MaxValue)
                {
                    return nextSync.ToString();
                }

                return "Not scheduled";
            }
        }

        /// <summary>
        /// Service-provided next sync text, with local calculation as a fallback.
        /// </summary>
        public string NextRun
        {
            get
            {
                // Off means no sync will run at all - never surface a leftover service timestamp.
                if (ScheduleSettings.ScheduleType == SyncScheduleType.Off)
                {
                    return "Not Configured";
                }

                // An explicit "no next sync" answer from the service must show as
                // not-configured - the GetNextSyncDate fallback below can still produce a date.
                if (_serviceReportedNoNextSync)
                {
                    return "Not Configured";
                }

                // Prefer the authoritative next-sync time computed by the service.
                if (!string.IsNullOrWhiteSpace(_nextSyncDateIsoFromService) &&
                    System.DateTime.TryParse(_nextSyncDateIsoFromService, null,
                        System.Globalization.DateTimeStyles.RoundtripKind, out var fromService))
                {
                    return FormatNextRun(fromService);
                }

                // Otherwise ask the scheduling service directly.
                try
                {
                    var fallback = _syncScheduleService?.GetNextSyncDate(false);
                    if (fallback.HasValue)
                    {
                        return FormatNextRun(fallback.Value);
                    }
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning($"Could not get the next sync from the schedule service: {ex.Message}");
                }

                return "Not Configured";
            }
        }

        private static string FormatNextRun(System.DateTime nextRun)
        {
            return nextRun.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
        }

        public SyncScheduleModelWrapper ScheduleSettings { get; }

        public SyncScheduleModelWrapper ScheduleSettingsClone { get; }

        public ICommand SmsProviderConnectionCommand { get; private set; }

        public ICommand SyncNowCommand { get; private set; }

        public ICommand AddScheduleCommand { get; private set; }

        public ICommand DuplicateScheduleCommand { get; private set; }

        public ICommand RemoveScheduleCommand { get; private set; }

        public IEnumerable<WeekRankItem> WeekRanks { get; private set; }

        public IEnumerable<SeverityPriorityItem> SeverityPriorityOptions { get; private set; }

        public IEnumerable<CvePriorityItem> CveCountPriorityOptions { get; private set; }

        public IEnumerable<SyncReportModeOption> SyncReportModeOptions { get; private set; }

        /// <summary>
        /// Gets the summary text shown above the schedule rows.
        /// </summary>
        public string ConfiguredCountText
        {
            get { return string.Format("{0} configured", ScheduleEntries.Count); }
        }

        /// <summary>
        /// Gets a value indicating whether any schedule rows are present.
        /// </summary>
        public bool HasScheduleEntries
        {
            get { return ScheduleEntries.Count > 0; }
        }

        /// <summary>
        /// Gets a value indicating whether the maximum number of schedule rows has been reached.
        /// </summary>
        public bool IsAtScheduleLimit
        {
            get { return ScheduleEntries.Count >= 50; }
        }

        /// <summary>
        /// Gets the warning shown when the schedule row limit is reached.
        /// </summary>
        public string ScheduleLimitMessage
        {
            get
            {
                if (!IsAtScheduleLimit)
                {
                    return string.Empty;
                }

                return string.Format("Maximum of {0} schedules reached.", 50);
            }
        }

        /// <summary>
        /// True when the MultiSchedule feature flag is enabled for the current tenant.
        /// Controls which editor panel is visible.
        /// </summary>
        public bool IsMultiScheduleEnabled
        {
            get { return _isMultiScheduleEnabled; }
            private set
            {
                if (SetProperty(ref _isMultiScheduleEnabled, value))
                {
                    RaisePropertyChanged(nameof(IsLegacyScheduleEditorVisible));
                    RaisePropertyChanged(nameof(IsMultiScheduleEditorVisible));
                    ScheduleConflictValidation();
                }
            }
        }

        /// <summary>
        /// True when the legacy single-row schedule editor should be displayed instead of the
        /// multi-schedule list. Inverse of <see cref="IsMultiScheduleEnabled"/>.
        /// </summary>
        public bool IsLegacyScheduleEditorVisible
        {
            get { return !_isMultiScheduleEnabled; }
        }

        /// <summary>
        /// True when the MultiSchedule editor should be displayed. Mirrors
        /// <see cref="IsMultiScheduleEnabled"/> but is named for symmetric XAML binding.
        /// </summary>
        public bool IsMultiScheduleEditorVisible
        {
            get { return _isMultiScheduleEnabled; }
        }

        /// <summary>
        /// Gets or sets the currently selected schedule row.
        /// </summary>
        public SyncScheduleEntryViewModel SelectedScheduleEntry
        {
            get { return _selectedScheduleEntry; }
            set
            {
                if (SetProperty(ref _selectedScheduleEntry, value))
                {
                    (DuplicateScheduleCommand as UIResources.DelegateCommand)?.RaiseCanExecuteChanged();
                    (RemoveScheduleCommand as UIResources.DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets the selected sync completion report mode.
        /// </summary>
        public SyncReportMode SelectedSyncReportMode
        {
            get { return _selectedSyncReportMode; }
            set
            {
                if (SetProperty(ref _selectedSyncReportMode, value))
                {
                    RaisePropertyChanged(nameof(IsDailyDigestSelected));
                    UpdateWrapperHash(CalculateWrapperHash());
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether the daily digest mode is selected.
        /// </summary>
        public bool IsDailyDigestSelected
        {
            get { return SelectedSyncReportMode == SyncReportMode.DailyDigest; }
        }

        /// <summary>
        /// Gets or sets the time used by daily sync digest email.
        /// </summary>
        public DateTime SyncReportDailyTime
        {
            get { return _syncReportDailyTime; }
            set
            {
                if (SetProperty(ref _syncReportDailyTime, value))
                {
                    RaisePropertyChanged(nameof(SyncReportDailyHour));
                    RaisePropertyChanged(nameof(SyncReportDailyMinute));
                    RaisePropertyChanged(nameof(SyncReportDailyAmPmText));
                    UpdateWrapperHash(CalculateWrapperHash());
                }
            }
        }

        /// <summary>
        /// Gets or sets the hour displayed in the daily digest time picker.
        /// </summary>
        public int SyncReportDailyHour
        {
            get
            {
                var hour = SyncReportDailyTime.Hour % 12;
                return hour == 0 ? 12 : hour;
            }
            set
            {
                // The current half of the day is kept. In PM, 12 stays 12 and 1..11 become 13..23;
                // in AM, 12 becomes 0. For example, picking 3 while showing 14:30 gives 15:30.
                var hour24 = SyncReportDailyTime.Hour >= 12
                    ? (value == 12 ? 12 : value + 12)
                    : (value == 12 ? 0 : value);

                // The date part is always today; only TimeOfDay is saved and hashed.
                SyncReportDailyTime = DateTime.Today.Add(new TimeSpan(hour24, SyncReportDailyTime.Minute, 0));
            }
        }

        /// <summary>
        /// Gets or sets the minute displayed in the daily digest time picker.
        /// </summary>
        public int SyncReportDailyMinute
        {
            get { return SyncReportDailyTime.Minute; }
            set { SyncReportDailyTime = DateTime.Today.Add(new TimeSpan(SyncReportDailyTime.Hour, value, 0)); }
        }

        /// <summary>
        /// Gets or sets the AM/PM setting displayed in the daily digest time picker.
        /// </summary>
        public string SyncReportDailyAmPmText
        {
            get { return SyncReportDailyTime.Hour >= 12 ? "PM" : "AM"; }
            set
            {
                var targetIsAm = string.Equals(value, "AM", StringComparison.OrdinalIgnoreCase);
                var currentIsAm = SyncReportDailyTime.Hour < 12;

                if (currentIsAm != targetIsAm)
                {
                    // Switching halves moves exactly 12 hours, so 09:15 becomes 21:15. The time is
                    // anchored to today, so it never crosses midnight.
                    SyncReportDailyTime = SyncReportDailyTime.AddHours(targetIsAm ? -12 : 12);
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether recent syncs are available.
        /// </summary>
        public bool IsRecentSyncsVisible
        {
            get { return _isRecentSyncsVisible; }
            private set { SetProperty(ref _isRecentSyncsVisible, value); }
        }

        /// <summary>
        /// Gets the status shown when no recent sync results are available.
        /// </summary>
        public string RecentSyncsStatusMessage
        {
            get { return _recentSyncsStatusMessage; }
            private set { SetProperty(ref _recentSyncsStatusMessage, value); }
        }

        /// <summary>
        /// The selected sync history format - "html" or "json".
        /// </summary>
        public string SelectedExportFormat
        {
            get { return _selectedExportFormat; }
            set { SetProperty(ref _selectedExportFormat, value); }
        }

        /// <summary>
        /// The selected sync history scope - "all", "last", "lastN" or "range".
        /// </summary>
        public string SelectedExportMode
        {
            get { return _selectedExportMode; }
            set
            {
                if (SetProperty(ref _selectedExportMode, value))
                {
                    RaisePropertyChanged(nameof(IsExportCountVisible));
                    RaisePropertyChanged(nameof(IsExportRangeVisible));
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// True when the last-X count input applies - the "Last X syncs" scope.
        /// </summary>
        public bool IsExportCountVisible
        {
            get { return string.Equals(SelectedExportMode, "lastN", StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// True when the date range inputs apply - the "Date range" scope.
        /// </summary>
        public bool IsExportRangeVisible
        {
            get { return string.Equals(SelectedExportMode, "range", StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// The upper bound of <see cref="ExportCount"/>: the number of syncs on record, capped
        /// at 500 and never below 1.
        /// </summary>
        public int ExportCountMaximum
        {
            // With 0 syncs on record the maximum is still 1, so the count can never be clamped to
            // 0.
            get { return Math.Max(1, Math.Min(500, _syncHistoryCount)); }
        }

        /// <summary>
        /// The last-X count, clamped to the 1..<see cref="ExportCountMaximum"/> range. Clamped
        /// rather than rejected because the maximum is only known once the service reports the
        /// history bounds, so the dialog cannot validate it as the number is typed.
        /// </summary>
        public int ExportCount
        {
            get { return _exportCount; }
            // The maximum in use is the one at the time of setting. ApplySyncHistoryBounds
            // re-assigns the count after loading bounds, so a value clamped too early is
            // corrected.
            set { SetProperty(ref _exportCount, Math.Max(1, Math.Min(ExportCountMaximum, value))); }
        }

        /// <summary>
        /// Lower bound of the date range, as chosen in the date picker.
        /// </summary>
        public DateTime? ExportFromDate
        {
            get { return _exportFromDate; }
            set
            {
                if (SetProperty(ref _exportFromDate, value))
                {
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Upper bound of the date range; inclusive up to the end of the chosen day.
        /// </summary>
        public DateTime? ExportToDate
        {
            get { return _exportToDate; }
            set
            {
                if (SetProperty(ref _exportToDate, value))
                {
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// The date of the oldest sync on record - the earliest a date range can begin. Null
        /// while the history is empty or the bounds have not loaded.
        /// </summary>
        public DateTime? ExportMinDate
        {
            get { return _exportMinDate; }
            private set { SetProperty(ref _exportMinDate, value); }
        }

        /// <summary>
        /// The date of the most recent sync on record - the latest a date range can end. Null
        /// while the history is empty or the bounds have not loaded.
        /// </summary>
        public DateTime? ExportMaxDate
        {
            get { return _exportMaxDate; }
            private set { SetProperty(ref _exportMaxDate, value); }
        }

        /// <summary>
        /// Whether any sync history exists to export - drives the dialog's empty state.
        /// </summary>
        public bool HasSyncHistory
        {
            get { return _syncHistoryCount > 0; }
        }

        /// <summary>
        /// One-line description of the history on record, shown above the scope options.
        /// </summary>
        public string ExportSummary
        {
            get
            {
                if (!HasSyncHistory)
                {
                    return "No sync history to export yet.";
                }

                return $"{_syncHistoryCount} sync{(_syncHistoryCount == 1 ? string.Empty : "s")} on record " +
                    $"from {ExportMinDate:d} to {ExportMaxDate:d}.";
            }
        }

        /// <summary>
        /// True while the service is producing the export - disables the dialog's buttons so
        /// a second click cannot start a second request.
        /// </summary>
        public bool IsExporting
        {
            get { return _isExporting; }
            private set
            {
                if (SetProperty(ref _isExporting, value))
                {
                    RaiseExportCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Has the service produce the export for the chosen scope and lets the user save it
        /// where they want.
        /// </summary>
        public ICommand ExportSyncHistoryCommand { get; private set; }

        /// <summary>
        /// Fetches the service-computed timeline for the current schedules.
        /// </summary>
        public ICommand LoadTimelineCommand { get; private set; }

        /// <summary>
        /// Switches the settings view to its timeline tab.
        /// </summary>
        public ICommand ViewTimelineCommand { get; private set; }

        /// <summary>
        /// The width of the timeline window, in hours.
        /// </summary>
        public int TimelineHours
        {
            get { return _timelineHours; }
            set
            {
                if (SetProperty(ref _timelineHours, value))
                {
                    RefreshTimelineSlice();
                }
            }
        }

        /// <summary>
        /// The service-computed overview chart.
        /// </summary>
        public SyncTimelineChart TimelineChart
        {
            get { return _timelineChart; }
            private set
            {
                if (SetProperty(ref _timelineChart, value))
                {
                    RaisePropertyChanged(nameof(HasTimeline));
                }
            }
        }

        /// <summary>
        /// The service-computed list for the current <see cref="TimelineHours"/> window.
        /// </summary>
        public List<SyncTimelineListGroup> TimelineListGroups
        {
            get { return _timelineListGroups; }
            private set
            {
                if (SetProperty(ref _timelineListGroups, value))
                {
                    TimelineListRows = SyncTimelineBuilder.FlattenList(value);
                    RaisePropertyChanged(nameof(TimelineListRows));
                    RaisePropertyChanged(nameof(HasTimelineList));
                }
            }
        }

        /// <summary>
        /// Whether the current window produced any list groups.
        /// </summary>
        public bool HasTimelineList
        {
            get { return TimelineListGroups != null && TimelineListGroups.Count > 0; }
        }

        /// <summary>
        /// Which of the two timeline views is shown - true for the grouped list, false for the
        /// chart.
        /// </summary>
        public bool IsTimelineListView
        {
            get { return _isTimelineListView; }
            set
            {
                if (SetProperty(ref _isTimelineListView, value))
                {
                    RefreshTimelineSlice();
                }
            }
        }

        /// <summary>
        /// Human-readable range for the selected width, e.g. "Mon 18 May to Sun 24 May".
        /// </summary>
        public string TimelineRangeText
        {
            get { return _timelineRangeText; }
            private set { SetProperty(ref _timelineRangeText, value); }
        }

        /// <summary>
        /// State of the timeline beneath the chart - loading, or a definitive "nothing runs
        /// here". Cleared once bars are shown.
        /// </summary>
        public string TimelineStatusText
        {
            get { return _timelineStatusText; }
            private set { SetProperty(ref _timelineStatusText, value); }
        }

        /// <summary>
        /// Whether the service returned any bars.
        /// </summary>
        public bool HasTimeline
        {
            get { return TimelineChart?.Rows != null && TimelineChart.Rows.Count > 0; }
        }

        /// <summary>
        /// Gets the cached settings hash used for unsaved-change detection.
        /// </summary>
        protected int WrapperHashProperty { get { return WrapperHash; } }

        public void SetSettings(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            // ApplyTo runs first in both modes. The multi-schedule path then overwrites the
            // top-level schedule fields from the first row, so in that mode the first row wins.
            ScheduleSettings.ApplyTo(settings);

            if (IsMultiScheduleEnabled)
            {
                ApplyMultiScheduleSettings(settings);
            }
            else
            {
                // Legacy single-schedule mode: keep the first SyncSchedules entry in line with
                // the top-level fields written by ApplyTo above.
                ApplyLegacyScheduleToFirstEntry(settings);
                settings.SyncReportMode = SelectedSyncReportMode;
                settings.SyncReportDailyTime = SyncReportDailyTime.TimeOfDay;
            }
        }

        /// <summary>
        /// Updates the first persisted schedule entry from the legacy top-level schedule fields.
        /// </summary>
        /// <param name="settings">The settings object being applied.</param>
        /// <remarks>
        /// In legacy mode the visible controls update the top-level settings fields; keep the
        /// already-loaded first schedule entry aligned with them.
        /// </remarks>
        public static void ApplyLegacyScheduleToFirstEntry(CoreSettings settings)
        {
            var first = settings?.SyncSchedules?.FirstOrDefault();
            if (first == null)
            {
                return;
            }

            // If the first entry has no recurrence, a new model is created and attached at the
            // end, so the first entry always has one afterwards.
            var recurrence = first.Recurrence ?? new SyncScheduleModel();
            // Only enable the entry when there is actually a schedule method.
            first.Enabled = settings.ScheduleMethod != SyncScheduleType.Off;
            // When the entry is disabled, the existing schedule type is kept rather than set to
            // Off. Re-enabling it restores the previous type.
            if (first.Enabled)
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
            first.RunMissedOnStartup = settings.RunMissedSyncOnStartup;
            first.Recurrence = recurrence;
        }

        public void UpdateSyncScheduleFromSettings()
        {
            var settings = _coreSettingsService.GetCoreSettings();
            // In multi-schedule mode a change is always assumed, because the clone comparison only
            // covers the legacy wrapper.
            var scheduleChanged = IsMultiScheduleEnabled || HasScheduleChanged(ScheduleSettingsClone.Model, ScheduleSettings.Model);

            if (scheduleChanged)
            {
                DateTime? nextSyncDate;

                if (_syncStatusClient != null)
                {
                    // Use the authoritative next-sync time from the service.
                    nextSyncDate = RecalculateNextSyncFromService();
                }
                else
                {
                    // Passing true here, but false in NextRun, presumably asks for a
                    // recalculation. If the result is empty, the cache is cleared below.
                    nextSyncDate = _syncScheduleService.GetNextSyncDate(true);
                    // An empty result must not leave a stale cached next sync behind.
                    if (!nextSyncDate.HasValue)
                    {
                        _syncScheduleService.ClearCachedNextSync();
                    }
                }

                // The baseline is refreshed only after a detected change, so the next comparison
                // is made against what was just applied.
                var clonedSchedule = CloneScheduleModel(ScheduleSettings.Model);
                ScheduleSettingsClone.LoadFrom(clonedSchedule);

                RaisePropertyChanged(nameof(NextRun));
                RaisePropertyChanged(nameof(NextRunPreview));

                // Notify other components that the schedule changed
                EventAggregator.Publish(new ScheduleChangedEvent
                {
                    NextSync = nextSyncDate,
                    ScheduleMethod = settings.ScheduleMethod,
                    LicenseKey = settings.LicenseKey
                });

                // After a save the snapshot matches the saved state, so this validation refreshes
                // the conflicts and the timeline.
                ScheduleConflictValidation();
            }
        }

        /// <summary>
        /// Re-computes the next sync via the service and refreshes the cached value the UI binds
        /// to, so the next-run indicator tracks the current settings right after a save.
        /// </summary>
        private System.DateTime? RecalculateNextSyncFromService()
        {
            try
            {
                // This blocks the calling thread until the service answers. The caller is
                // synchronous and uses the returned date straight away in the published event.
                var status = _syncStatusClient.GetSyncStatusAsync(true).GetAwaiter().GetResult();
                _nextSyncDateIsoFromService = status?.NextSyncDateIso;
                // Distinguish "service explicitly has no next sync" from "no service reply" -
                // only the former should suppress the GetNextSyncDate fallback in NextRun.
                _serviceReportedNoNextSync = status != null && string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                if (!string.IsNullOrWhiteSpace(status?.NextSyncDateIso) &&
                    System.DateTime.TryParse(status.NextSyncDateIso, null, System.Globalization.DateTimeStyles.RoundtripKind, out var parsed))
                {
                    return parsed;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while recalculating next sync from the service", ex);
            }

            return null;
        }

        /// <summary>
        /// async void is used because the constructor cannot await. Every exception is caught here,
        /// because one that escaped would crash the dispatcher.
        /// </summary>
        private async void InitializeNextSyncFromServiceAsync()
        {
            // Without a status client, NextRun depends only on the local fallback.
            if (_syncStatusClient == null) return;
            try
            {
                var status = await _syncStatusClient.GetSyncStatusAsync().ConfigureAwait(false);
                if (status != null)
                {
                    _nextSyncDateIsoFromService = status.NextSyncDateIso;
                    // A blank ISO value from the service means it has no next sync. NextRun then
                    // shows "Not Configured" even if the local fallback could find a date.
                    _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                    InvokeOnUIThread(() => RaisePropertyChanged(nameof(NextRun)));
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not fetch next sync from service on load: {ex.Message}");
            }
        }

        /// <summary>
        /// Refreshes timestamps reported by the service after a scheduled sync completes. The small
        /// registry settling delay gives the service a moment to finish writing its result keys
        /// before the UI reads registry-backed displays.
        /// </summary>
        internal async Task OnSyncCompletedAsync()
        {
            try
            {
                // Give the service a moment to finish writing its results before reading them back.
                await Task.Delay(RegistrySettleDelay).ConfigureAwait(false);
                await RefreshNextSyncFromServiceAsync().ConfigureAwait(false);
                // This also reloads the export bounds, so the export dialog's count and dates
                // include the new sync.
                await LoadRecentSyncResultsAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Error during the post-sync next-sync refresh: {ex.Message}");
            }
        }

        /// <summary>
        /// Re-reads scheduling state from the service and refreshes the displayed next sync in place.
        /// </summary>
        /// <returns>A task that completes after the next-sync state has been reloaded.</returns>
        private async Task RefreshNextSyncFromServiceAsync()
        {
            try
            {
                if (_syncStatusClient != null)
                {
                    var status = await _syncStatusClient.GetSyncStatusAsync().ConfigureAwait(false);
                    if (status != null)
                    {
                        _nextSyncDateIsoFromService = status.NextSyncDateIso;
                        _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(status.NextSyncDateIso);
                    }
                }
                // Raised on the UI thread even if the status client is missing, so the local
                // preview still refreshes.
                InvokeOnUIThread(() =>
                {
                    RaisePropertyChanged(nameof(NextRun));
                    RaisePropertyChanged(nameof(NextRunPreview));
                });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not read the next sync from the service after a sync: {ex.Message}");
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Unsubscribe to prevent memory leaks
                ScheduleSettings.PropertyChanged -= Wrapper_PropertyChanged;
            }
            base.Dispose(disposing);
        }

        private SyncScheduleModel CreateScheduleModelFromSettings(CoreSettings settings)
        {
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
                EnableSyncPriority = settings.EnableSyncPriority,
                SyncPriorityMinimumSeverity = settings.SyncPriorityMinimumSeverity,
                SyncPriorityMinimumCveCount = settings.SyncPriorityMinimumCveCount
            };
        }

        private SyncScheduleModel CloneScheduleModel(SyncScheduleModel source)
        {
            return new SyncScheduleModel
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
        }

        private CoreSettings CreateCoreSettingsFromWrapper()
        {
            return new CoreSettings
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
        }

        private bool HasScheduleChanged(SyncScheduleModel oldModel, SyncScheduleModel newModel)
        {
            if (oldModel == null || newModel == null) return true;

            // Check schedule type changes
            if (oldModel.ScheduleType != newModel.ScheduleType) return true;

            // Check specific schedule settings based on type
            switch (newModel.ScheduleType)
            {
                // When the type is unchanged and Off, the other fields are ignored. Edits to them
                // while Off do not count as a schedule change.
                case SyncScheduleType.Off:
                    return false; // No specific settings to check for Off mode

                case SyncScheduleType.Hourly:
                    return oldModel.HourlyInterval != newModel.HourlyInterval;

                case SyncScheduleType.Daily:
                    return oldModel.ScheduleTime != newModel.ScheduleTime;

                case SyncScheduleType.Weekly:
                    return oldModel.ScheduleTime != newModel.ScheduleTime ||
                           oldModel.ScheduleDay != newModel.ScheduleDay;

                case SyncScheduleType.Monthly:
                    return oldModel.ScheduleTime != newModel.ScheduleTime ||
                           oldModel.ScheduleDate != newModel.ScheduleDate;

                case SyncScheduleType.Day:
                    return oldModel.ScheduleTime != newModel.ScheduleTime ||
                           oldModel.ScheduleDay != newModel.ScheduleDay ||
                           oldModel.ScheduleRank != newModel.ScheduleRank ||
                           oldModel.OffsetDay != newModel.OffsetDay;

                case SyncScheduleType.Shift24:
                    return oldModel.ScheduleTime != newModel.ScheduleTime ||
                           oldModel.ScheduleDay != newModel.ScheduleDay;

                case SyncScheduleType.Shift12:
                    return oldModel.ScheduleTime != newModel.ScheduleTime;

                default:
                    // Any type not listed here counts as changed, so new types are recalculated.
                    return true;
            }
        }

        private void ExecuteSmsProviderConnection()
        {
            var connectionView = _subFormFactory.CreateSmsProviderConnectionView().OwnedBy(this);
            if (connectionView.ShowDialog() == true)
            {
                UpdateWrapperHash(CalculateWrapperHash());
            }

            UpdateConfigMgrConnectionStatus();
            UpdateSmsProviderButtonHighlight();
        }

        private void ExecuteSyncNow()
        {
           _uiLogger?.LogDebug("Sync Now requested; publishing SyncNowEvent.");
            EventAggregator?.Publish(new SyncNowEvent());
        }

        private void InitializeCollections()
        {
            DaysOfWeek = new List<DayOfWeek>
            {
                DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday
            };

            WeekRanks = new List<WeekRankItem>
            {
                new WeekRankItem { Value = 0, DisplayName = "First" },
                new WeekRankItem { Value = 1, DisplayName = "Second" },
                new WeekRankItem { Value = 2, DisplayName = "Third" },
                new WeekRankItem { Value = 3, DisplayName = "Fourth" },
                new WeekRankItem { Value = 4, DisplayName = "Last" }
            };

            AmPmOptions = new List<string> { "AM", "PM" };

            SeverityPriorityOptions = new List<SeverityPriorityItem>
            {
                new SeverityPriorityItem { Value = WsusSecurityRating.Unspecified, DisplayName = "Disabled" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Critical, DisplayName = "Critical only" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Important, DisplayName = "Important and above" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Moderate, DisplayName = "Moderate and above" },
                new SeverityPriorityItem { Value = WsusSecurityRating.Low, DisplayName = "Low and above" }
            };

            CveCountPriorityOptions = new List<CvePriorityItem>
            {
                new CvePriorityItem { Value = 0, DisplayName = "Disabled" },
                new CvePriorityItem { Value = 1, DisplayName = "1 or more" },
                new CvePriorityItem { Value = 3, DisplayName = "3 or more" },
                new CvePriorityItem { Value = 5, DisplayName = "5 or more" },
                new CvePriorityItem { Value = 10, DisplayName = "10 or more" }
            };

            SyncReportModeOptions = new List<SyncReportModeOption>
            {
                new SyncReportModeOption { Value = SyncReportMode.PerSync, DisplayName = "Per sync" },
                new SyncReportModeOption { Value = SyncReportMode.DailyDigest, DisplayName = "Daily digest" }
            };
        }

        private void InitializeCommands()
        {
            SmsProviderConnectionCommand = new DelegateCommand(ExecuteSmsProviderConnection);
            SyncNowCommand = new DelegateCommand(ExecuteSyncNow, CanSyncNow);
            AddScheduleCommand = new DelegateCommand(AddScheduleEntry, CanAddOrDuplicateScheduleEntry);
            DuplicateScheduleCommand = new DelegateCommand(DuplicateSelectedScheduleEntry,
                () => SelectedScheduleEntry != null && CanAddOrDuplicateScheduleEntry());
            RemoveScheduleCommand = new DelegateCommand(RemoveSelectedScheduleEntry, CanRemoveSelectedScheduleEntry);
            ExportSyncHistoryCommand = new DelegateCommand(async () => await ExportSyncHistoryAsync(), CanExportSyncHistory);
            LoadTimelineCommand = new DelegateCommand(async () => await LoadTimelineAsync());
            ViewTimelineCommand = new DelegateCommand(() => EventAggregator?.Publish(new NavigateToSettingsTabEvent(
                NavigateToSettingsTabEvent.TargetTab.Timeline)));
        }

        private void RaiseExportCanExecuteChanged()
        {
            (ExportSyncHistoryCommand as UIResources.DelegateCommand)?.RaiseCanExecuteChanged();
        }

        private bool CanExportSyncHistory()
        {
            // Export needs recorded history, no export already running, and a status client.
            if (!HasSyncHistory || IsExporting || _syncStatusClient == null)
            {
                return false;
            }

            if (IsExportRangeVisible)
            {
                // Only calendar dates are compared, so a range of one day (from equals to) is
                // allowed.
                return ExportFromDate != null && ExportToDate != null &&
                    ExportFromDate.Value.Date <= ExportToDate.Value.Date;
            }

            return true;
        }

        internal async Task ExportSyncHistoryAsync()
        {
            if (!CanExportSyncHistory())
            {
                return;
            }

            IsExporting = true;

            // Remember what had keyboard focus so it can be restored once the dialogs close.
            IInputElement focusedElement = Keyboard.FocusedElement;

            try
            {
                DateTime? exportFromUtc = null;
                DateTime? exportToUtc = null;

                if (IsExportRangeVisible)
                {
                    // The dates are day-granular: the lower bound starts at midnight of its day
                    // and the upper bound runs to the last tick of its day. Both are converted to
                    // UTC for the service.
                    var from = ExportFromDate!.Value;
                    // The range is turned into UTC instants for local midnight to
                    // 23:59:59.9999999. For example, 3 to 5 June in UTC+2 becomes 2 June 22:00Z to
                    // 5 June 21:59:59.9999999Z.
                    exportFromUtc = DateTime.SpecifyKind(from.Date, DateTimeKind.Local).ToUniversalTime();
                    var to = ExportToDate!.Value;
                    exportToUtc = DateTime.SpecifyKind(to.Date.AddDays(1).AddTicks(-1), DateTimeKind.Local).ToUniversalTime();
                }

                // ExportCount is sent for every mode; the service is expected to use it only for
                // "lastN". The date bounds are null unless the mode is "range".
                var export = await _syncStatusClient.ExportSyncHistoryAsync(
                        SelectedExportFormat, SelectedExportMode, ExportCount, exportFromUtc, exportToUtc)
                    .ConfigureAwait(true);

                // Both a null reply and a zero count are shown as "no match", and no file is
                // written.
                if (export == null || export.SyncCount == 0)
                {
                    MessageDialogService?.Show(
                        "No syncs match the selected range.",
                        "Export Sync History",
                        MessageDialogButton.OK);
                    return;
                }

                var isHtml = string.Equals(SelectedExportFormat, "html", StringComparison.OrdinalIgnoreCase);
                var dialog = new SaveFileDialog
                {
                    FileName = export.FileName,
                    DefaultExt = isHtml ? ".html" : ".json",
                    Filter = isHtml
                        ? "HTML report (*.html)|*.html"
                        : "JSON file (*.json)|*.json"
                };

                if (dialog.ShowDialog() != true)
                {
                    return;
                }

                // UTF-8 without a byte order mark - a BOM at the start of an .html document
                // renders as a stray character before the title.
                File.WriteAllText(dialog.FileName, export.Content, new UTF8Encoding(encoderShouldEmitUTF8Identifier: false));

                MessageDialogService?.Show(
                    $"Exported {export.SyncCount} sync{(export.SyncCount == 1 ? string.Empty : "s")} to {dialog.FileName}.",
                    "Export Complete",
                    MessageDialogButton.OK);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while exporting sync history", ex);

                MessageDialogService?.ShowError(
                    $"The sync history could not be exported: {ex.Message}",
                    "Export Error",
                    MessageDialogButton.OK);
            }
            finally
            {
                // The flag is reset even on error or cancel, so the export button always becomes
                // usable again.
                IsExporting = false;
                focusedElement?.Focus();
            }
        }

        private async Task LoadSyncHistoryBoundsAsync()
        {
            SyncHistoryBounds bounds = null;

            try
            {
                bounds = await _syncStatusClient.GetSyncHistoryBoundsAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not load sync history bounds from the service: {ex.Message}");
            }

            // The bounds drive bound properties, so apply them on the UI thread.
            InvokeOnUIThread(() => ApplySyncHistoryBounds(bounds));
        }

        internal void ApplySyncHistoryBounds(SyncHistoryBounds bounds)
        {
            // History counts only when both timestamps are present; a positive count without dates
            // is treated as empty.
            var hasHistory = bounds != null && bounds.Count > 0
                && bounds.OldestStartUtc != null && bounds.NewestStartUtc != null;

            _syncHistoryCount = hasHistory ? bounds.Count : 0;

            ExportMinDate = hasHistory ? ToLocalDate(bounds.OldestStartUtc.Value) : (DateTime?)null;
            ExportMaxDate = hasHistory ? ToLocalDate(bounds.NewestStartUtc.Value) : (DateTime?)null;

            // A previously chosen range can start or end outside the history now - clamp it
            // to the available bounds.
            ExportFromDate = hasHistory && ExportFromDate != null && ExportMinDate != null && ExportMaxDate != null &&
                ExportFromDate >= ExportMinDate && ExportFromDate <= ExportMaxDate
                ? ExportFromDate
                : ExportMinDate;
            ExportToDate = hasHistory && ExportToDate != null && ExportMinDate != null && ExportMaxDate != null &&
                ExportToDate >= ExportMinDate && ExportToDate <= ExportMaxDate
                ? ExportToDate
                : ExportMaxDate;

            // Re-apply the count so it is clamped to the new maximum.
            if (hasHistory)
            {
                // The count is assigned from its own field so the setter clamps it against the new
                // maximum. For example, 40 becomes 12 when only 12 syncs exist.
                ExportCount = _exportCount;
            }

            RaisePropertyChanged(nameof(HasSyncHistory));
            RaisePropertyChanged(nameof(ExportCountMaximum));
            RaisePropertyChanged(nameof(ExportSummary));
            RaiseExportCanExecuteChanged();
        }

        /// <summary>
        /// SpecifyKind makes sure ToLocalTime treats the value as UTC even if it arrived as
        /// Unspecified.
        /// </summary>
        private static DateTime ToLocalDate(DateTime utc) =>
            DateTime.SpecifyKind(utc, DateTimeKind.Utc).ToLocalTime().Date;
        private bool IsSessionReadOnly => _uiSessionState?.IsReadOnly ?? false;
        private bool CanSyncNow() => !IsSessionReadOnly && _canRunServiceActions;
        private bool IsMspLicense { get; set; }

        private bool EvaluateMspLicense()
        {
            try
            {
                return _featureManagerService?.GetFeatureEnablement(FeatureFlags.IntuneMultiTenancy).GetAwaiter().GetResult() == true;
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
            var previousSelectedId = SelectedScheduleEntry?.Id;
            var previousSelectedIndex = previousSelectedId != null ? ScheduleEntries.IndexOf(SelectedScheduleEntry) : -1;

            // Handlers are detached before Clear so that the discarded rows stop driving hash
            // updates and validation.
            foreach (var entry in ScheduleEntries)
            {
                entry.PropertyChanged -= ScheduleEntry_PropertyChanged;
            }
            ScheduleEntries.Clear();
            // The rows are rebuilt from saved settings, so the next validation becomes the new
            // conflict baseline.
            _conflictBaselinePending = true;
            _pendingConflictSignature = null;

            var schedules = settings?.SyncSchedules;
            if (schedules == null || schedules.Count == 0)
            {
                // If no schedule list has been saved, one row is made from the legacy top-level
                // fields, so the editor never starts empty.
                schedules = new List<SyncScheduleEntry> { CreateScheduleEntryFromLegacy(settings ?? new CoreSettings()) };
            }

            var index = 0;
            foreach (var schedule in schedules)
            {
                var entryVm = new SyncScheduleEntryViewModel(
                    schedule.Clone(),
                    _syncScheduleService,
                    index == 0,
                    IsWsusTargetVisible,
                    IsConfigMgrTargetVisible,
                    IsIntuneTargetVisible,
                    _coreSettings?.IntuneTenants,
                    IsMspLicense);
                entryVm.PropertyChanged += ScheduleEntry_PropertyChanged;
                ScheduleEntries.Add(entryVm);
                index++;
            }

            var selected = previousSelectedId.HasValue
                ? ScheduleEntries.FirstOrDefault(e => e.Id == previousSelectedId.Value)
                : null;
            if (selected == null && previousSelectedIndex >= 0 && ScheduleEntries.Count > 0)
            {
                // If the previously selected Id is gone, the same position is reselected, clamped
                // to the new last index. For example, index 4 with 3 rows selects index 2.
                selected = ScheduleEntries[Math.Max(0, Math.Min(previousSelectedIndex, ScheduleEntries.Count - 1))];
            }
            SelectedScheduleEntry = selected ?? ScheduleEntries.FirstOrDefault();

            UpdateDuplicateNameWarnings();
            RaisePropertyChanged(nameof(ScheduleEntries));
            RaiseScheduleCountProperties();
        }

        private SyncScheduleEntry CreateScheduleEntryFromLegacy(CoreSettings settings)
        {
            return new SyncScheduleEntry
            {
                Name = "Default schedule",
                Enabled = settings.ScheduleMethod != SyncScheduleType.Off,
                Recurrence = CreateScheduleModelFromSettings(settings),
                Scope = SyncScope.Full,
                RunMissedOnStartup = settings.RunMissedSyncOnStartup
            };
        }

        private void ScheduleEntry_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Conflict display state is set by the conflict round-trip itself, not by user
            // edits - don't re-hash or re-validate off the back of it.
            if (SyncScheduleEntryViewModel.IsConflictProperty(e.PropertyName))
            {
                return;
            }
            if (e.PropertyName == nameof(SyncScheduleEntryViewModel.Name))
            {
                UpdateDuplicateNameWarnings();
            }

            // Every non-conflict row edit re-hashes, refreshes the preview and queues a debounced
            // validation. The order does not matter, because validation runs after the debounce.
            UpdateWrapperHash(CalculateWrapperHash());
            RaisePropertyChanged(nameof(NextRunPreview));
            ScheduleConflictValidation();
        }

        /// <summary>
        /// Debounced, cancellable conflict validation against the service for the current
        /// (possibly unsaved) schedule state. Each call cancels any pending in-flight validation,
        /// so rapid edits only trigger one call after the user stops typing.
        /// </summary>
        private void ScheduleConflictValidation()
        {
            if (_syncStatusClient == null)
            {
                return;
            }

            // The previous source is cancelled but never disposed, and the field is replaced
            // before the new call starts. Only the newest token stays live, so any earlier
            // validation still pending stops at its next token check.
            _conflictValidationCts?.Cancel();
            var cts = new CancellationTokenSource();
            _conflictValidationCts = cts;
            // The snapshot is taken at the time of the edit, not after the debounce. A validation
            // therefore checks exactly the state that was current when it was queued.
            var snapshot = BuildScheduleSnapshot();
            ValidateScheduleConflictsAsync(snapshot, cts.Token);
        }

        private List<SyncScheduleEntry> BuildScheduleSnapshot()
        {
            if (!_isMultiScheduleEnabled)
            {
                var legacyEntry = CreateScheduleEntryFromLegacy(CreateCoreSettingsFromWrapper());
                if (ScheduleEntries.Count > 0)
                {
                    // In legacy mode the snapshot is built from the wrapper, but it reuses the
                    // first row's Id so that conflict results and timeline rows map back to that
                    // row.
                    legacyEntry.Id = ScheduleEntries[0].Id;
                }
                return new List<SyncScheduleEntry> { legacyEntry };
            }

            return ScheduleEntries.Select(entry => entry.ToModel()).ToList();
        }

        /// <summary>
        /// Validates a schedule snapshot against the service after a short debounce, then
        /// fetches the matching timeline. Takes the token explicitly so a superseded validation
        /// stops on its own token rather than the field's newer one.
        /// </summary>
        internal async Task ValidateScheduleConflictsAsync(List<SyncScheduleEntry> snapshot, CancellationToken token)
        {
            try
            {
                // Debounce: wait before calling the service so rapid edits only validate once.
                await Task.Delay(ConflictValidationDelay, token);

                var conflicts = await _syncStatusClient.ValidateSchedulesAsync(snapshot, token) ?? new List<SyncScheduleConflict>();
                // The delay and the service call both observe the token, but a reply that lands
                // after cancellation must still be dropped here; applying it would overwrite
                // conflicts from the newer snapshot that superseded this one.
                if (token.IsCancellationRequested) return;

                InvokeOnUIThread(() => ApplyScheduleConflicts(conflicts));

                // The timeline is fetched only after the conflicts are applied, and for a fixed
                // 744-hour window (31 days). Every width the chart or list offers is sliced
                // locally from this one fetch, so no width may need more than 744 hours.
                var timeline = await _syncStatusClient.GetTimelineAsync(snapshot, 744, token);
                // This is checked again because the timeline call is a second await, and an edit
                // in between supersedes this snapshot.
                if (!token.IsCancellationRequested)
                {
                    InvokeOnUIThread(() => ApplyTimeline(timeline));
                }
            }
            catch (OperationCanceledException)
            {
                // Superseded by a newer schedule change - the newer validation handles the result.
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Schedule conflict validation unavailable: {ex.Message}");
            }
        }

        /// <summary>
        /// Fetches the service-computed timeline on demand - the same fetch
        /// ValidateScheduleConflictsAsync uses, without the debounce or cancellation.
        /// A failed fetch clears the timeline and shows an error status.
        /// </summary>
        public async Task LoadTimelineAsync()
        {
            if (_syncStatusClient == null)
            {
                TimelineStatusText = "The timeline could not be loaded from the service.";
                return;
            }

            try
            {
                TimelineStatusText = "Loading timeline...";
                var snapshot = BuildScheduleSnapshot();
                var timeline = await _syncStatusClient.GetTimelineAsync(
                    snapshot, 744, CancellationToken.None);
                InvokeOnUIThread(() => ApplyTimeline(timeline));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Schedule timeline unavailable: {ex.Message}");
                InvokeOnUIThread(() =>
                {
                    // After a failure, all timeline state is cleared so nothing from an earlier
                    // load can still be shown.
                    _timeline = null;
                    _timelineListHours = -1;
                    _timelineListCache.Clear();
                    TimelineChart = new SyncTimelineChart();
                    TimelineListGroups = new List<SyncTimelineListGroup>();
                    TimelineStatusText = "The timeline could not be loaded from the service.";
                });
            }
        }

        /// <summary>
        /// Stores the service-computed timeline and its chart and initial list slice. Kept
        /// internal and synchronous like <see cref="ApplyScheduleConflicts"/>, so it can be
        /// driven directly from a test with a hand-built <see cref="SyncScheduleTimeline"/>.
        /// Also resets <see cref="_timelineListCache"/> - a new timeline means every
        /// previously-cached width's content is stale, not just the open one.
        /// </summary>
        internal void ApplyTimeline(SyncScheduleTimeline timeline)
        {
            // Enabled schedules only, so the tooltip facts only come from the rows that have bars.
            var scheduleInfos = ScheduleEntries
                .Where(entry => entry.Enabled && entry.Recurrence?.ScheduleType != SyncScheduleType.Off)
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

            _timeline = timeline;
            _timelineSchedules = scheduleInfos;
            // Resetting to -1 forces RefreshTimelineSlice to rebuild the list for the current
            // width from the new timeline.
            _timelineListHours = -1;
            _timelineListCache.Clear();
            // Bars are built for every row the service returns, but tooltip details only exist for
            // enabled rows with a schedule.
            TimelineChart = SyncTimelineBuilder.BuildChart(timeline, scheduleInfos, null);
            TimelineStatusText = HasTimeline ? string.Empty : "No enabled schedules run in this period.";
            RefreshTimelineSlice();
        }

        /// <summary>
        /// Updates the range text for the selected <see cref="TimelineHours"/> and, in list view,
        /// the list slice - a local operation against the already-fetched <see cref="_timeline"/>,
        /// served from <see cref="_timelineListCache"/> when this width was already built since
        /// the last <see cref="ApplyTimeline"/>.
        /// </summary>
        private void RefreshTimelineSlice()
        {
            // If the chart is empty or invalid, the range text is taken from the raw timeline
            // instead of the view window.
            if (TimelineChart == null || TimelineChart.ToLocal <= TimelineChart.FromLocal)
            {
                TimelineRangeText = SyncTimelineBuilder.BuildRangeText(_timeline, null);
            }
            else
            {
                SyncTimelineLayout.GetView(TimelineChart, TimelineHours, out var from, out var to);
                TimelineRangeText = SyncTimelineBuilder.BuildRangeText(from, to, null);
            }

            // List slices are built only in list view. A width already built since the last
            // ApplyTimeline comes from the cache.
            if (IsTimelineListView && _timelineListHours != TimelineHours)
            {
                if (!_timelineListCache.TryGetValue(TimelineHours, out var cached))
                {
                    cached = SyncTimelineBuilder.BuildList(_timeline, _timelineSchedules, null, TimelineHours);
                    _timelineListCache[TimelineHours] = cached;
                }
                TimelineListGroups = cached;
                _timelineListHours = TimelineHours;
            }
        }

        /// <summary>
        /// Applies validated conflicts back onto the view-model rows: the overlap warning and a
        /// per-schedule conflict indicator. Kept internal and synchronous so it can be tested
        /// without a network round-trip.
        /// </summary>
        internal void ApplyScheduleConflicts(IReadOnlyCollection<SyncScheduleConflict> conflicts)
        {
            LatestConflicts = (conflicts ?? Array.Empty<SyncScheduleConflict>()).Where(c => c != null).ToList();

            // First validation after the rows were (re)built is the existing-overlap baseline:
            // pairs that already overlapped before the user's first edit are not changes to
            // confirm, so they join the acknowledged set silently.
            if (_conflictBaselinePending)
            {
                _conflictBaselinePending = false;
                // The baseline is stored as a signature of schedule-id pairs. Renaming a schedule
                // does not invalidate it, but giving a schedule a new Id does.
                _acknowledgedConflictSignature = BuildConflictSignature(LatestConflicts);
            }
            var overlappingEntries = ScheduleEntries
                .Where(entry => entry.Enabled && entry.HasTargetSelected)
                .ToList();
            var configuredIntuneTenants = _coreSettings?.IntuneTenants?.Select(t => t.Id).ToList();
            // ToDictionary throws if two rows share an Id. Added and duplicated rows always get a
            // new Guid, so the Ids stay unique unless the saved settings already contain a
            // duplicate.
            var keys = overlappingEntries.ToDictionary(
                entry => entry.Id,
                entry => SyncScheduleConflictDetector.BuildResourceKeys(entry.ToModel(), configuredIntuneTenants));

            foreach (var entry in ScheduleEntries)
            {
                var entryConflicts = LatestConflicts
                    .Where(c => c.ScheduleIdA == entry.Id || c.ScheduleIdB == entry.Id)
                    .ToList();
                var otherNames = new List<string>();
                // Rows that are disabled or have no target have no keys, so they get an empty name
                // list.
                if (keys.TryGetValue(entry.Id, out var myKeys))
                {
                    // This list holds enabled, targeted rows that share no resource key with this
                    // row. That means they are schedules that cannot conflict with this one, even
                    // if they overlap in time.
                    otherNames = overlappingEntries
                        .Where(other => other.Id != entry.Id &&
                            SyncScheduleConflictDetector.SharedKeys(myKeys, keys[other.Id]).Count == 0)
                        .Select(other => other.Name)
                        .ToList();
                }
                entry.SetConflicts(entryConflicts, FindScheduleEntry, GoToSchedule, otherNames);
            }
        }

        /// <summary>
        /// Returns the warning text to show when pressing Save would introduce NEW conflicts -
        /// conflict pairs the user has not already acknowledged - and null when there is nothing
        /// new to confirm (normal edit/save, conflicts the user already acknowledged, or
        /// validation unavailable).
        /// </summary>
        public async Task<string> GetNewScheduleConflictWarningAsync()
        {
            if (_syncStatusClient == null || !_isMultiScheduleEnabled)
            {
                return null;
            }

            // If validation throws, the last conflicts applied are used instead, so a failed
            // pre-save check still warns about conflicts already known.
            var conflicts = LatestConflicts;
            try
            {
                // Cancel any in-flight debounced pass and validate for the current
                // (possibly unsaved) state, then apply so LatestConflicts reflects it.
                _conflictValidationCts?.Cancel();
                // This always uses the multi-schedule rows; legacy mode has already returned null
                // above.
                var snapshot = ScheduleEntries.Select(entry => entry.ToModel()).ToList();
                // ConfigureAwait(true) keeps the continuation on the UI thread, because
                // ApplyScheduleConflicts updates bound row state directly, without
                // InvokeOnUIThread.
                var validated = await _syncStatusClient.ValidateSchedulesAsync(snapshot, CancellationToken.None).ConfigureAwait(true);
                ApplyScheduleConflicts(validated ?? new List<SyncScheduleConflict>());
                conflicts = LatestConflicts;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Schedule conflict check before save unavailable: {ex.Message}");
            }

            var signature = BuildConflictSignature(conflicts);
            // An empty conflict set never warns, even when the acknowledged signature is
            // non-empty. Conflicts that were removed are never something to confirm.
            if (conflicts.Count == 0 || string.Equals(signature, _acknowledgedConflictSignature, StringComparison.Ordinal))
            {
                return null;
            }

            // The signature is only staged here. AcknowledgeScheduleConflicts promotes it after
            // the save goes ahead, so cancelling the warning leaves the old acknowledgement in
            // place.
            _pendingConflictSignature = signature;
            return BuildConflictWarning(conflicts);
        }

        /// <summary>
        /// Marks the current conflict set as acknowledged - called when a save proceeded
        /// without pushback or the user explicitly chose "Save anyway", so an identical
        /// conflict set never prompts twice.
        /// </summary>
        public void AcknowledgeScheduleConflicts()
        {
            // Acknowledging does nothing unless a warning was produced since the last
            // acknowledgement or rebuild. A save that warned about nothing acknowledges nothing.
            if (_pendingConflictSignature != null)
            {
                _acknowledgedConflictSignature = _pendingConflictSignature;
                _pendingConflictSignature = null;
            }
        }

        /// <summary>
        /// Stable identity of a conflict set - the canonically ordered schedule-pair ids, so the
        /// signature does not depend on display names.
        /// </summary>
        internal static string BuildConflictSignature(IEnumerable<SyncScheduleConflict> conflicts)
        {
            // Each pair is ordered so that A|B and B|A give the same key. Duplicates are then
            // dropped and the pairs sorted ordinally, so the result order does not matter. For
            // example, pairs (b,a),(a,b),(c,a) give "a|b;a|c".
            return string.Join(";", (conflicts ?? Enumerable.Empty<SyncScheduleConflict>())
                .Where(c => c != null)
                .Select(c => c.ScheduleIdA.CompareTo(c.ScheduleIdB) <= 0
                    ? $"{c.ScheduleIdA}|{c.ScheduleIdB}"
                    : $"{c.ScheduleIdB}|{c.ScheduleIdA}")
                .Distinct()
                .OrderBy(pair => pair, StringComparer.Ordinal));
        }

        private string BuildConflictWarning(IReadOnlyList<SyncScheduleConflict> conflicts)
        {
            var culture = CultureInfo.CurrentCulture;
            var lines = conflicts.Select(c =>
            {
                // The resource wording comes from whichever schedule of the pair is still a row.
                // If neither is, the raw shared-resource strings are joined instead.
                var entry = FindScheduleEntry(c.ScheduleIdA) ?? FindScheduleEntry(c.ScheduleIdB);
                var resources = entry?.DescribeResources(c.SharedResources)
                                ?? string.Join(", ", c.SharedResources ?? new List<string>());
                return $"- {c.ScheduleNameA} and {c.ScheduleNameB} - both use {resources} - next overlap " +
                       $"{c.FirstOverlapLocal.ToString("ddd d MMM", culture)} {c.FirstOverlapLocal.ToString("t", culture)}";
            });
            return "These schedules use the same target at the same time. They won't run together - the later one waits for the first to finish, unless it is set to skip.\n\n" +
                   string.Join("\n", lines);
        }

        private SyncScheduleEntryViewModel FindScheduleEntry(Guid id) =>
            ScheduleEntries.FirstOrDefault(entry => entry.Id == id);

        internal void GoToSchedule(Guid id)
        {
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

            var template = ScheduleEntries.FirstOrDefault()?.ToModel() ?? CreateScheduleEntryFromLegacy(_coreSettings);
            var clone = template.Clone();

            clone.Id = Guid.NewGuid();
            clone.Name = GetUniqueScheduleName("New schedule");
            clone.Enabled = true;

            var entryVm = new SyncScheduleEntryViewModel(
                clone,
                _syncScheduleService,
                false,
                IsWsusTargetVisible,
                IsConfigMgrTargetVisible,
                IsIntuneTargetVisible,
                _coreSettings?.IntuneTenants,
                IsMspLicense);
            entryVm.PropertyChanged += ScheduleEntry_PropertyChanged;
            ScheduleEntries.Add(entryVm);
            SelectedScheduleEntry = entryVm;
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

            var clone = SelectedScheduleEntry.ToModel();
            clone.Id = Guid.NewGuid();
            // Shorten the base name so the suffix still fits within the 64-character limit.
            var baseName = SyncScheduleEntryViewModel.ClampName(SelectedScheduleEntry.Name) ?? string.Empty;
            const string copySuffix = " copy";
            // If the base name plus " copy" would exceed 64 characters, the base is cut to 59. For
            // example, a 62-character name keeps 59 characters, then " copy" is appended for 64.
            var clampedBase = baseName.Length + copySuffix.Length <= 64
                ? baseName
                : baseName.Substring(0, Math.Max(0, 64 - copySuffix.Length));
            // GetUniqueScheduleName can cut the " copy" suffix again to fit a number. For example,
            // " copy" may become " cop 2" near the limit.
            clone.Name = GetUniqueScheduleName(clampedBase + copySuffix);

            var entryVm = new SyncScheduleEntryViewModel(
                clone,
                _syncScheduleService,
                false,
                IsWsusTargetVisible,
                IsConfigMgrTargetVisible,
                IsIntuneTargetVisible,
                _coreSettings?.IntuneTenants,
                IsMspLicense);
            entryVm.PropertyChanged += ScheduleEntry_PropertyChanged;
            ScheduleEntries.Add(entryVm);
            SelectedScheduleEntry = entryVm;
            UpdateDuplicateNameWarnings();
            RaiseScheduleCountProperties();
            UpdateWrapperHash(CalculateWrapperHash());
        }

        private bool CanRemoveSelectedScheduleEntry()
        {
            return SelectedScheduleEntry != null && !SelectedScheduleEntry.IsPrimary && ScheduleEntries.Count > 1;
        }

        private void RemoveSelectedScheduleEntry()
        {
            if (!CanRemoveSelectedScheduleEntry())
            {
                return;
            }

            var removedIndex = ScheduleEntries.IndexOf(SelectedScheduleEntry);
            SelectedScheduleEntry.PropertyChanged -= ScheduleEntry_PropertyChanged;
            ScheduleEntries.Remove(SelectedScheduleEntry);
            // The row at the removed position is selected, or the new last row if the removed row
            // was last. Remove requires more than one row, so the index is always valid.
            SelectedScheduleEntry = ScheduleEntries[Math.Max(0, Math.Min(removedIndex, ScheduleEntries.Count - 1))];
            UpdateDuplicateNameWarnings();
            RaiseScheduleCountProperties();
            UpdateWrapperHash(CalculateWrapperHash());
        }

        private bool CanAddOrDuplicateScheduleEntry()
        {
            // The limit of 50 is repeated in IsAtScheduleLimit and ScheduleLimitMessage and must
            // be kept the same in all three.
            return ScheduleEntries.Count < 50;
        }

        private void RaiseScheduleCountProperties()
        {
            RaisePropertyChanged(nameof(ConfiguredCountText));
            RaisePropertyChanged(nameof(HasScheduleEntries));
            RaisePropertyChanged(nameof(IsAtScheduleLimit));
            RaisePropertyChanged(nameof(ScheduleLimitMessage));
            (AddScheduleCommand as UIResources.DelegateCommand)?.RaiseCanExecuteChanged();
            (DuplicateScheduleCommand as UIResources.DelegateCommand)?.RaiseCanExecuteChanged();
            // Every add, duplicate or remove changes the snapshot, so it queues a new validation.
            ScheduleConflictValidation();
        }

        private string GetUniqueScheduleName(string baseName)
        {
            // Clamp the baseline first so the numbered suffix can actually fit.
            baseName = SyncScheduleEntryViewModel.ClampName(baseName) ?? string.Empty;
            var candidate = baseName;
            var counter = 2;

            while (ScheduleEntries.Any(entry => string.Equals(entry.Name, candidate, StringComparison.OrdinalIgnoreCase)))
            {
                // The counter starts at 2, so the first clash gives "New schedule 2". Names are
                // compared case-insensitively, and trimmed names are not compared.
                var suffix = $" {counter++}";
                // Truncate the base (not the fully-formed candidate) and re-append the suffix -
                // truncating the already-suffixed candidate would erase the uniqueness this
                // method exists to guarantee.
                var clampedBase = baseName.Length + suffix.Length <= 64
                    ? baseName
                    : baseName.Substring(0, Math.Max(0, 64 - suffix.Length));
                candidate = clampedBase + suffix;
            }

            return candidate;
        }

        private void UpdateDuplicateNameWarnings()
        {
            // Names are compared trimmed and case-insensitively, and blank names are never
            // flagged. For example, "Daily" and " daily " are flagged; two empty names are not.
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
            var models = ScheduleEntries.Select(entry => entry.ToModel()).ToList();
            // A schedule list with no rows is never saved; the legacy fields supply a fallback
            // entry.
            if (models.Count == 0)
            {
                models.Add(CreateScheduleEntryFromLegacy(settings));
            }

            settings.SyncSchedules = models;
            settings.SyncReportMode = SelectedSyncReportMode;
            settings.SyncReportDailyTime = SyncReportDailyTime.TimeOfDay;

            // Keep the first entry mirrored into the top-level properties until downstream
            // readers move off them.
            var first = models[0];
            if (first.Recurrence != null)
            {
                // A disabled first entry is mirrored as Off.
                settings.ScheduleMethod = first.Enabled
                    ? first.Recurrence.ScheduleType
                    : SyncScheduleType.Off;
                settings.HourlyInterval = first.Recurrence.HourlyInterval;
                settings.ScheduleTime = first.Recurrence.ScheduleTime;
                settings.ScheduleDay = first.Recurrence.ScheduleDay;
                settings.ScheduleDate = first.Recurrence.ScheduleDate;
                settings.ScheduleRank = first.Recurrence.ScheduleRank;
                settings.OffsetDay = first.Recurrence.OffsetDay;
                // AddOffsetDay is true only for a positive offset here, but
                // CreateCoreSettingsFromWrapper uses any non-zero offset. A negative offset gives
                // different results on the two paths.
                settings.AddOffsetDay = first.Recurrence.OffsetDay > 0;
                settings.RunMissedSyncOnStartup = first.RunMissedOnStartup;
            }
        }

        private bool IsWsusTargetVisible => _coreSettings == null || !_coreSettings.DisableWsusFeature;

        private bool IsConfigMgrTargetVisible => _coreSettings == null || !_coreSettings.DisableSccmFeature;

        private bool IsIntuneTargetVisible => _coreSettings == null || !_coreSettings.DisableIntuneFeature;

        private void LoadRecentSyncResults()
        {
            _ = LoadRecentSyncResultsAsync();
        }

        /// <summary>
        /// Loads the syncs of the last 7 days from the service for the Recent Syncs panel, then
        /// refreshes the export bounds.
        /// </summary>
        /// <returns>A task that refreshes the visible result collection.</returns>
        internal async Task LoadRecentSyncResultsAsync()
        {
            if (_syncStatusClient == null)
            {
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
                var results = await _syncStatusClient.GetSyncHistoryAsync(RecentSyncHistoryDays, RecentSyncHistoryCount);

                var display = results ?? new List<SyncResult>();
                InvokeOnUIThread(() =>
                {
                    RecentSyncs.Clear();

                    foreach (var result in display)
                    {
                        RecentSyncs.Add(new SyncResultViewModel(result));
                    }

                    IsRecentSyncsVisible = RecentSyncs.Count > 0;
                    RecentSyncsStatusMessage = RecentSyncs.Count == 0 ? "No syncs have run in the last 7 days." : string.Empty;
                });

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

        private void InitializeSyncActionGating()
        {
            try
            {
                _uiSessionState = _subFormFactory?.Retrieve<IUiSessionStateService>();
                if (_uiSessionState != null)
                {
                    _uiSessionState.ReadOnlyChanged += (s, e) => RefreshSyncActionCommand();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Failed to resolve session state service for sync-action gating", ex);
            }

            _ = EvaluateServiceActionWritePermissionAsync();
        }

        private async Task EvaluateServiceActionWritePermissionAsync()
        {
            try
            {
                var permissionsClient = _subFormFactory?.Retrieve<IPermissionsClient>();
                if (permissionsClient == null) return;
                var response = await permissionsClient.GetPermissionsAsync().ConfigureAwait(false);
                // A null permissions reply leaves the actions enabled. Otherwise local admins, or
                // a granted ServiceActionWrite role, enable them.
                _canRunServiceActions = response == null || response.IsLocalAdmin ||
                                         response.Permissions.Any(p => p.Granted &&
                                             string.Equals(p.Role, "ServiceActionWrite", StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Failed to evaluate service action write permission", ex);
                // Fail-open-on-UI: if permission evaluation fails, leave actions enabled.
                _canRunServiceActions = true;
            }
            finally
            {
                // The command is refreshed on both success and failure, so the gating follows the
                // final value of _canRunServiceActions.
                RefreshSyncActionCommand();
            }
        }

        private void RefreshSyncActionCommand()
        {
            void Refresh()
            {
                (SyncNowCommand as UIResources.DelegateCommand)?.RaiseCanExecuteChanged();
            }

            // Keep the in-progress sync Cancel buttons under the same gating as Sync Now.
            if (ServiceStatusViewModel != null)
            {
                // CanCancelRuns is set on the calling thread. This may be a pool thread when
                // called after the permission await.
                ServiceStatusViewModel.CanCancelRuns = CanSyncNow();
            }

            if (_uiDispatcher == null || _uiDispatcher.CheckAccess())
            {
                Refresh();
            }
            else
            {
                // BeginInvoke is asynchronous, so CanExecute may refresh after this method
                // returns.
                _uiDispatcher.BeginInvoke(new Action(Refresh));
            }
        }

        private bool IsInstalledOnSiteServer()
        {
            try
            {
                var installationDirectory = _registry.GetValueFromSubKey(
                    @"SOFTWARE\Microsoft\SMS\Setup",
                    "Installation Directory",
                    null,
                    RegistryBaseKey.LocalMachine64);
                if (!string.IsNullOrEmpty(installationDirectory))
                {
                    // Only a site server has the wsyncmgr.box inbox under the ConfigMgr
                    // installation folder, so an existing folder means the server can start a SUP
                    // sync itself.
                    return Directory.Exists(Path.Combine(installationDirectory, @"inboxes\wsyncmgr.box"));
                }
            }
            catch
            {
                // Registry unavailable - fall back to the configured SMS Provider check.
            }

            return false;
        }
        public override Task ReloadFromSettingsAsync()
        {
            // Reloading reuses the handler for saved settings; the event it receives carries no
            // data that the handler reads.
            OnCoreSettingsSaved(new CoreSettingsSavedEvent());
            return Task.CompletedTask;
        }
        private void OnCoreSettingsSaved(CoreSettingsSavedEvent @event)
        {
            _coreSettings = _coreSettingsService.GetCoreSettings();
            SelectedSyncReportMode = _coreSettings.SyncReportMode;
            SyncReportDailyTime = DateTime.Today.Add(_coreSettings.SyncReportDailyTime);
            // Rebuilding the rows resets the conflict baseline, so conflicts that were saved count
            // as acknowledged on the next validation.
            LoadScheduleEntriesFromSettings(_coreSettings);
            LoadRecentSyncResults();

            // Update the wrapper with new settings without re-entering Wrapper_PropertyChanged,
            // and never leave the handler unhooked on a failure.
            ScheduleSettings.PropertyChanged -= Wrapper_PropertyChanged;
            try
            {
                var newSchedule = CreateScheduleModelFromSettings(_coreSettings);
                ScheduleSettings.LoadFrom(newSchedule);
            }
            finally
            {
                ScheduleSettings.PropertyChanged += Wrapper_PropertyChanged;
            }

            // Update hash and clear unsaved changes since we're loading saved data
            var newWrapperHash = CalculateWrapperHash();
            UpdateWrapperHash(newWrapperHash);
            // The hash is updated first and then tracking is reset, so the saved state becomes the
            // clean baseline.
            ResetWrapperChangeTracking();

            UpdateSmsProviderOptionsVisibility();
            UpdateConfigMgrConnectionStatus();

            if (ScheduleSettings.ScheduleType == SyncScheduleType.Off)
            {
                // Off means no sync will run - drop any cached next-sync value so NextRun
                // shows the not-configured text.
                _nextSyncDateIsoFromService = null;
                // Setting this to true makes NextRun show "Not Configured" until the service next
                // reports a date.
                _serviceReportedNoNextSync = true;
            }

            RaisePropertyChanged(nameof(NextRun));
        }

        private void UpdateConfigMgrConnectionStatus()
        {
            try
            {
                IsConfigMgrConnected = _configMgrService.IsConnected();
                CanTriggerSupSync = IsInstalledOnSiteServer() || _configMgrService.IsConfigured();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not update ConfigMgr connection status for the sync schedule tab: {ex.Message}");
                IsConfigMgrConnected = false;
                try
                {
                    CanTriggerSupSync = IsInstalledOnSiteServer();
                }
                catch (Exception localSiteError)
                {
                    _uiLogger?.LogDebug($"Could not determine local ConfigMgr site-server status for SUP sync fallback: {localSiteError.Message}");
                    CanTriggerSupSync = false;
                }
            }
        }

        private void UpdateSmsProviderButtonHighlight()
        {
            // Highlight when ConfigMgr is NOT connected
            IsSmsProviderButtonHighlighted = !IsConfigMgrConnected;
        }

        private void UpdateSmsProviderOptionsVisibility()
        {
            // Hide SMS Provider and Service Connection Point when WSUS is disabled
            IsSmsProviderOptionsVisible = !_coreSettings.DisableWsusFeature;
        }


        private void Wrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Recalculate hash on any wrapper property change
            var newHash = CalculateWrapperHash();
            UpdateWrapperHash(newHash);

            // Handle specific property changes for better UX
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
            // Prime the hash with the loaded settings
            var initialHash = CalculateWrapperHash();
            UpdateWrapperHash(initialHash);

            // Ensure we start with no unsaved changes
            ResetWrapperChangeTracking();
        }

        private int CalculateWrapperHash()
        {
            // Create a simple hash based on all wrapper properties
            unchecked
            {
                int hash = 17;

                // This is a 17/31 rolling hash, so the order of fields matters. The rows are
                // hashed in collection order, so reordering them counts as a change.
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

                // Include each schedule entry so multi-entry edits (additions, removals,
                // per-entry changes) trip the unsaved-changes marker.
                foreach (var entry in ScheduleEntries)
                {
                    hash = hash * 31 + entry.GetScheduleHash();
                }

                hash = hash * 31 + ScheduleSettings.EnableSyncPriority.GetHashCode();
                hash = hash * 31 + ScheduleSettings.SyncPriorityMinimumSeverity.GetHashCode();
                hash = hash * 31 + ScheduleSettings.SyncPriorityMinimumCveCount.GetHashCode();

                return hash;
            }
        }
    }
}
