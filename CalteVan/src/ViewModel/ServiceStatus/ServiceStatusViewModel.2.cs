/*
 * Shows the sync service's state in a WPF status view. Event-aggregator messages about progress,
 * completion, errors, resets, schedule changes and settings saves update bindable properties, and
 * license data, the service's HTTP sync status, core settings, the registry and the settings file
 * supply the statistics. LoadPublisherStatisticsAsync is the main refresh path: it runs once from
 * the constructor and again after completion, settings saves, statistics notifications and view
 * reloads, and it also rebuilds SyncRuns through ApplySyncRuns. Next-sync and last-sync values are
 * kept as raw ISO strings in fields, so event handlers and later reloads agree, and the schedule
 * service is used only as a fallback. Progress events throttle run-list refetches through a shared
 * timestamp, and each cancel request is followed by a run-list refresh.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CalteVan.Helpers;
using CalteVan.UIResources;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Licensing;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Diagnostics;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.ViewModel.ServiceStatus
{
    /// <summary>
    /// Backs the status view: the bindable properties have private setters and are changed only by
    /// the handlers and loaders below, except CanCancelRuns, which outside code can set.
    /// </summary>
    public class ServiceStatusViewModel : ViewModelBase
    {
        /// <summary>
        /// Backing field for CurrentState; its setter also notifies the four Is/Has flags and
        /// StateDisplayText, which are all derived from it.
        /// </summary>
        private SyncState _currentState;
        /// <summary>
        /// Initial status line; OnSyncReset and DismissError restore this same text.
        /// </summary>
        private string _statusText = "Waiting for sync status...";
        private string _currentApplication;
        private int _progress;
        private int _total;
        private double _progressPercentage;
        private string _lastErrorMessage;
        private DateTime? _lastSyncCompletedTime;
        private ProductType? _currentProductType;
        private string _lastSyncDate;
        /// <summary>
        /// Raw last-sync string from the latest SyncCompleted event that carried one;
        /// LoadPublisherStatisticsAsync falls back to it when the service status has no last-sync
        /// value.
        /// </summary>
        private string _lastSyncDateIsoFromEvent;
        /// <summary>
        /// Raw next-sync string, set by schedule events and by the fetched service status;
        /// GetNextSyncDisplay prefers it over the schedule service.
        /// </summary>
        private string _nextSyncDateIsoFromService;
        /// <summary>
        /// True when the service reported no next sync: a null NextSync in a schedule event or a
        /// blank value in the status DTO. It makes GetNextSyncDisplay return N/A without asking the
        /// schedule service.
        /// </summary>
        private bool _serviceReportedNoNextSync;
        private string _nextSync;
        private string _publishedAppCount;
        private string _publishedUpdateCount;
        private string _publishedCveCount;
        private string _totalSyncs;
        private string _productSelectionCount;
        private string _lastSettingsSaved;
        private string _installedVersion;
        private string _cloudConnectionStatus;
        private bool _isCloudConnected;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ILicenseService _licenseService;
        private readonly IRegistry _registryProvider;
        /// <summary>
        /// Optional dependency and may be null; GetNextSyncDisplay checks it before use.
        /// </summary>
        private readonly ISyncScheduleService _syncScheduleService;
        /// <summary>
        /// Optional and may be null; when null, FetchSyncStatusAsync returns null and CanCancelRun
        /// is false for every row.
        /// </summary>
        private readonly ISyncStatusClient _syncStatusClient;
        private bool _hasRuns;
        /// <summary>
        /// UTC time of the last run-list rebuild or throttled refresh request. It starts at
        /// MinValue, so the first progress event always triggers a refresh.
        /// </summary>
        private DateTime _lastRunListRefreshUtc = DateTime.MinValue;
        /// <summary>
        /// Wait between a SyncCompleted event and the statistics reload it triggers.
        /// </summary>
        private static readonly TimeSpan RegistrySettleDelay = TimeSpan.FromSeconds(3);
        /// <summary>
        /// Wait before the second statistics load that follows a settings save or a view reload.
        /// </summary>
        private static readonly TimeSpan SettingsSavedSecondaryRefreshDelay = TimeSpan.FromSeconds(2);
        /// <summary>
        /// Minimum spacing between run-list refetches triggered by progress events.
        /// </summary>
        private static readonly TimeSpan RunListProgressRefreshInterval = TimeSpan.FromSeconds(5);

        /// <summary>
        /// Holds active runs first, then queued runs. ApplySyncRuns replaces the whole contents on
        /// the UI thread, so bound rows always mirror one status fetch.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<SyncRunItemViewModel> SyncRuns { get; } = new System.Collections.ObjectModel.ObservableCollection<SyncRunItemViewModel>();

        /// <summary>
        /// Core settings, license and registry services are required and throw
        /// ArgumentNullException when null. Commands are built before any subscription because
        /// handlers such as OnSyncErrored cast DismissErrorCommand and CancelRunCommand.
        /// </summary>
        public ServiceStatusViewModel(
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILicenseService licenseService,
            IRegistry registryProvider,
            ISyncScheduleService syncScheduleService = null,
            ISyncStatusClient syncStatusClient = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            EventAggregator = eventAggregator;
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _registryProvider = registryProvider ?? throw new ArgumentNullException(nameof(registryProvider));
            _syncScheduleService = syncScheduleService;
            _syncStatusClient = syncStatusClient;

            // Initialize commands
            InitializeCommands();

            // Subscribe to sync events
            SubscribeToEvent<SyncProgressChanged>(OnSyncProgressChanged);
            SubscribeToEvent<SyncEvent>(OnSyncEvent);
            SubscribeToEvent<SyncCompleted>(OnSyncCompleted);
            SubscribeToEvent<SyncErrored>(OnSyncErrored);
            SubscribeToEvent<SyncReset>(OnSyncReset);

            // Subscribe to CoreSettings events
            SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);

            // Subscribe to PublisherConnection events
            SubscribeToEvent<PublisherConnection>(OnPublisherConnectionChanged);

            // Subscribe to CloudConfigUpdatedEvent
            SubscribeToEvent<CloudConfigUpdatedEvent>(OnCloudConfigUpdated);

            // Only update next sync when the service notifies us
            SubscribeToEvent<ScheduleChangedEvent>(OnScheduleChanged);
            SubscribeToEvent<SyncScheduleRecalculated>(OnScheduleRecalculated);

            SubscribeToEvent<PublisherStatisticsRefreshed>(OnPublisherStatisticsRefreshed);
            // Not awaited: the async void loader starts the first statistics load and logs its own
            // failures, so construction returns before the license and service calls finish.
            InitializePublisherStatisticsAsync();
        }

        #region Properties

        public SyncState CurrentState
        {
            get => _currentState;
            private set
            {
                // SetProperty returns true only when the value actually changed, so the dependent
                // notifications are raised only on a real state transition.
                if (SetProperty(ref _currentState, value))
                {
                    RaisePropertyChanged(nameof(IsSyncing));
                    RaisePropertyChanged(nameof(HasError));
                    RaisePropertyChanged(nameof(IsIdle));
                    RaisePropertyChanged(nameof(IsCompleted));
                    RaisePropertyChanged(nameof(StateDisplayText));
                }
            }
        }

        public string StatusText
        {
            get => _statusText;
            private set => SetProperty(ref _statusText, value);
        }

        public string CurrentApplication
        {
            get => _currentApplication;
            private set => SetProperty(ref _currentApplication, value);
        }

        public int Progress
        {
            get => _progress;
            private set => SetProperty(ref _progress, value);
        }

        public int Total
        {
            get => _total;
            private set => SetProperty(ref _total, value);
        }

        public double ProgressPercentage
        {
            get => _progressPercentage;
            private set => SetProperty(ref _progressPercentage, value);
        }

        public string LastErrorMessage
        {
            get => _lastErrorMessage;
            private set => SetProperty(ref _lastErrorMessage, value);
        }

        public DateTime? LastSyncCompletedTime
        {
            get => _lastSyncCompletedTime;
            private set => SetProperty(ref _lastSyncCompletedTime, value);
        }

        public ProductType? CurrentProductType
        {
            get => _currentProductType;
            private set => SetProperty(ref _currentProductType, value);
        }

        /// <summary>
        /// Display text for the current sync state
        /// </summary>
        public string StateDisplayText
        {
            get
            {
                // SyncState.Idle and any value not listed here both display as Idle.
                switch (CurrentState)
                {
                    case SyncState.Syncing: return "Syncing";
                    case SyncState.Completed: return "Completed";
                    case SyncState.Error: return "Error";
                    case SyncState.Idle:
                    default: return "Idle";
                }
            }
        }

        /// <summary>
        /// True if currently syncing
        /// </summary>
        public bool IsSyncing => CurrentState == SyncState.Syncing;

        /// <summary>
        /// True if there's an error
        /// </summary>
        public bool HasError => CurrentState == SyncState.Error;

        /// <summary>
        /// True if idle
        /// </summary>
        public bool IsIdle => CurrentState == SyncState.Idle;

        /// <summary>
        /// True if completed
        /// </summary>
        public bool IsCompleted => CurrentState == SyncState.Completed;


        public string LastSyncDate
        {
            get => _lastSyncDate;
            private set => SetProperty(ref _lastSyncDate, value);
        }

        public string NextSync
        {
            get => _nextSync;
            private set => SetProperty(ref _nextSync, value);
        }

        public string PublishedAppCount
        {
            get => _publishedAppCount;
            private set => SetProperty(ref _publishedAppCount, value);
        }

        public string PublishedUpdateCount
        {
            get => _publishedUpdateCount;
            private set => SetProperty(ref _publishedUpdateCount, value);
        }

        public string PublishedCveCount
        {
            get => _publishedCveCount;
            private set => SetProperty(ref _publishedCveCount, value);
        }

        public string TotalSyncs
        {
            get => _totalSyncs;
            private set => SetProperty(ref _totalSyncs, value);
        }

        public string ProductSelectionCount
        {
            get => _productSelectionCount;
            private set => SetProperty(ref _productSelectionCount, value);
        }

        public string LastSettingsSaved
        {
            get => _lastSettingsSaved;
            private set => SetProperty(ref _lastSettingsSaved, value);
        }

        public string InstalledVersion
        {
            get => _installedVersion;
            private set => SetProperty(ref _installedVersion, value);
        }

        public string CloudConnectionStatus
        {
            get => _cloudConnectionStatus;
            private set => SetProperty(ref _cloudConnectionStatus, value);
        }

        /// <summary>
        /// Portal URL hyperlink for clickable link in UI
        /// </summary>
        public string CloudPortalUrl => "https://portal.vendor.example";

        /// <summary>
        /// True if cloud is connected (for IsEnabled binding on details button)
        /// </summary>
        public bool IsCloudConnected
        {
            get => _isCloudConnected;
            private set => SetProperty(ref _isCloudConnected, value);
        }

        public bool HasRuns
        {
            get => _hasRuns;
            private set => SetProperty(ref _hasRuns, value);
        }

        /// <summary>
        /// Starts true, so cancelling is allowed until outside code turns it off.
        /// </summary>
        private bool _canCancelRuns = true;
        /// <summary>
        /// When the value changes, CancelRunCommand is re-evaluated on the UI thread, so every
        /// row's cancel button follows it through CanCancelRun.
        /// </summary>
        public bool CanCancelRuns
        {
            get => _canCancelRuns;
            set
            {
                if (SetProperty(ref _canCancelRuns, value))
                {
                    InvokeOnUIThread(() => ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged());
                }
            }
        }

        #endregion

        #region Commands

        public ICommand DismissErrorCommand { get; private set; }
        public ICommand CancelRunCommand { get; private set; }
        public ICommand OpenCloudPortalCommand { get; private set; }

        /// <summary>
        /// Command availability is not tied to property changes automatically, so the state
        /// handlers raise CanExecuteChanged themselves after they change CurrentState or a row's
        /// cancel flag.
        /// </summary>
        private void InitializeCommands()
        {
            // Enabled only while HasError, that is while CurrentState is Error.
            DismissErrorCommand = new DelegateCommand(
                DismissError,
                () => HasError);

            // Failures while opening the portal are caught and logged by the handler
            // so that a hyperlink click cannot crash the UI.
            OpenCloudPortalCommand = new DelegateCommand(
                OpenCloudPortal);

            // Generic command, so each row passes its own SyncRunItemViewModel as the parameter.
            CancelRunCommand = new DelegateCommand<SyncRunItemViewModel>(
                ExecuteCancelRun,
                CanCancelRun);
        }

        /// <summary>
        /// Allowed only for a non-null row that has not already asked to cancel, while
        /// CanCancelRuns is on and a status client exists. A row with CancelRequested set stays
        /// disabled until a run-list rebuild replaces it with a new row object.
        /// </summary>
        private bool CanCancelRun(SyncRunItemViewModel run)
        {
            return run != null && !run.CancelRequested && CanCancelRuns && _syncStatusClient != null;
        }

        private async void ExecuteCancelRun(SyncRunItemViewModel run)
        {
            // Checked again because a command can be executed without a preceding CanExecute
            // check.
            if (!CanCancelRun(run))
            {
                return;
            }

            // Set before the request is sent, so the row's button is disabled while the call is in
            // flight and a second click cannot send a duplicate cancel.
            run.CancelRequested = true;
            ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged();

            try
            {
                // Awaited so the refresh below sees the outcome of the cancel request.
                bool result = await _syncStatusClient.CancelRunAsync(run.RunId).ConfigureAwait(false);
                // A rejected cancel is only logged; CancelRequested stays true, and the refresh
                // below replaces the row anyway.
                if (!result)
                {
                    _uiLogger?.LogWarning($"Service did not accept cancel for sync run {run.RunId}; it may have already finished");
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while cancelling sync run {run.RunId}", ex);
                // On an exception the flag is cleared on the UI thread, so the user can try
                // cancelling the same row again.
                InvokeOnUIThread(() =>
                {
                    run.CancelRequested = false;
                    ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged();
                });
            }

            // Runs after both success and failure and rebuilds the rows from the service's current
            // list of active and queued runs.
            await RefreshSyncRunsAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// FetchSyncStatusAsync already turns fetch errors into null, which makes ApplySyncRuns
        /// empty the list. This catch covers anything else that throws while applying the result.
        /// </summary>
        private async Task RefreshSyncRunsAsync()
        {
            try
            {
                SyncStatusDto status = await FetchSyncStatusAsync().ConfigureAwait(false);
                ApplySyncRuns(status);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while refreshing sync run list", ex);
            }
        }

        // Event-driven refresh (sync event, completion, error, reset) deliberately
        // not awaited: no caller benefits from waiting on the server round-trip
        // before returning, and blocking here would stall the event aggregator's
        // handler dispatch for no gain.
        private void RefreshSyncRunsInBackground() => _ = RefreshSyncRunsAsync();

        /// <summary>
        /// Reloads the visible sync-run rows from a freshly fetched status DTO.
        /// </summary>
        internal void ApplySyncRuns(SyncStatusDto status)
        {
            // Stamped on every rebuild, whatever the caller, so any rebuild delays the next
            // progress-driven refetch by the full interval.
            _lastRunListRefreshUtc = DateTime.UtcNow;
            List<SyncRunItemViewModel> runs = new List<SyncRunItemViewModel>();
            // A null status, from a missing client or a failed fetch, gives an empty list: the
            // rows are cleared and HasRuns becomes false.
            if (status != null)
            {
                // Null lists count as empty and null entries are skipped. Active runs are added
                // before queued runs, which sets the display order; for example, 2 active and 1
                // queued run give 3 rows with the active ones on top.
                runs.AddRange((status.ActiveRuns ?? new List<SyncRunInfoDto>())
                    .Where(r => r != null)
                    .Select(r => new SyncRunItemViewModel(r)));
                runs.AddRange((status.QueuedRuns ?? new List<SyncRunInfoDto>())
                    .Where(r => r != null)
                    .Select(r => new SyncRunItemViewModel(r)));
            }

            // The row objects are built on the calling thread; only the collection changes run on
            // the UI thread, where bound controls observe them.
            InvokeOnUIThread(() =>
            {
                // Clearing and re-adding gives every row a new view model, so any per-row
                // CancelRequested flag from before is dropped.
                SyncRuns.Clear();
                foreach (SyncRunItemViewModel run in runs)
                {
                    SyncRuns.Add(run);
                }

                HasRuns = SyncRuns.Count > 0;

                // Re-evaluate whether the refreshed rows can be cancelled.
                ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged();
            });
        }

        // Opens the cloud portal in the default browser.
        private void OpenCloudPortal()
        {
            try
            {
                // UseShellExecute lets the shell open the address with the default handler instead
                // of trying to start it as an executable.
                ProcessStartInfo startInfo = new ProcessStartInfo
                {
                    FileName = CloudPortalUrl,
                    UseShellExecute = true
                };
                Process.Start(startInfo);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while opening cloud portal '{CloudPortalUrl}'", ex);
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Every progress message forces the Syncing state, even after a Completed or Error state,
        /// and rewrites the progress fields on the UI thread.
        /// </summary>
        private void OnSyncProgressChanged(SyncProgressChanged progress)
        {
            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Syncing;
                CurrentProductType = progress.ProductType;
                CurrentApplication = progress.CurrentApp;
                Progress = progress.Progress;
                Total = progress.Total;
                // Calculate progress percentage
                ProgressPercentage = progress.Total > 0
                    ? (double)progress.Progress / progress.Total * 100
                    : 0;

                StatusText = $"Publishing {progress.ProductType}: {progress.CurrentApp} ({progress.Progress}/{progress.Total})";
                // Any error text left from an earlier failure is cleared once progress resumes.
                LastErrorMessage = null;
            });

            // Refresh the run list while progress comes in, throttled so a multi-product sync
            // doesn't refetch on every update; the completed/error/reset handlers cover the final state.
            if (DateTime.UtcNow - _lastRunListRefreshUtc >= RunListProgressRefreshInterval)
            {
                _lastRunListRefreshUtc = DateTime.UtcNow;
                RefreshSyncRunsInBackground();
            }
        }

        /// <summary>
        /// Free-text event info replaces the status line only while syncing, so completion or error
        /// text is not overwritten; a null event or blank info is ignored.
        /// </summary>
        private void OnSyncEvent(SyncEvent syncEvent)
        {
            InvokeOnUIThread(() =>
            {
                if (CurrentState == SyncState.Syncing)
                {
                    if (!string.IsNullOrWhiteSpace(syncEvent?.EventInfo))
                    {
                        StatusText = syncEvent.EventInfo;
                    }
                }
            });
        }

        /// <summary>
        /// Event handlers must be async void; the awaited refresh is wrapped so its failures are
        /// logged rather than escaping.
        /// </summary>
        private async void OnSyncCompleted(SyncCompleted completed)
        {
            // Only a non-blank value overwrites the stored string, so a completion event without a
            // date keeps the previous one.
            if (!string.IsNullOrWhiteSpace(completed?.LastSyncDateIso))
            {
                _lastSyncDateIsoFromEvent = completed.LastSyncDateIso;
            }

            // Immediately update UI to final completion state
            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Completed;
                LastSyncCompletedTime = DateTime.Now;
                ProgressPercentage = 100;
                StatusText = "Sync completed at " + DateTime.Now.ToString("g", CultureInfo.CurrentCulture);
                CurrentApplication = null;
                LastErrorMessage = null;
                // A null result means no usable date, and the LastSyncDate already shown is kept.
                string syncFromEvent = FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                if (syncFromEvent != null)
                {
                    LastSyncDate = syncFromEvent;
                }
            });

            try
            {
                // The completion state is already on screen before this waits for
                // RegistrySettleDelay and reloads. The reload also rebuilds the run list, so no
                // separate run refresh is started here.
                await RefreshAfterSyncCompletedAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during post-sync refresh triggered by SyncCompleted event", ex);
            }
        }

        // Gives the service a moment to settle before reloading the statistics.
        private async Task RefreshAfterSyncCompletedAsync()
        {
            try
            {
                // Example: a completion at time t leads to a statistics reload no earlier than t
                // plus 3 seconds.
                await Task.Delay(RegistrySettleDelay).ConfigureAwait(false);
                await LoadPublisherStatisticsAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during post-sync publisher statistics refresh", ex);
            }
        }

        /// <summary>
        /// Calls ForceRefreshLicense instead of GetLicense, so the counts come from a refreshed
        /// license rather than the normal lookup.
        /// </summary>
        private async void OnPublisherStatisticsRefreshed(PublisherStatisticsRefreshed e)
        {
            try
            {
                await LoadPublisherStatisticsAsync(forceRefreshLicense: true);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during publisher statistics refresh after SignalR notification", ex);
            }
        }

        private async void OnCoreSettingsSaved(CoreSettingsSavedEvent e)
        {
            try
            {
                await RefreshAfterSettingsSavedAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during refresh triggered by CoreSettingsSavedEvent", ex);
            }
        }

        /// <summary>
        /// Ignores the event's content and re-reads the configured flag from core settings.
        /// </summary>
        private void OnPublisherConnectionChanged(PublisherConnection e)
        {
            LoadCloudConnectionStatus();
        }

        /// <summary>
        /// Unlike OnPublisherConnectionChanged, this uses the configured flag carried in the event
        /// instead of asking core settings.
        /// </summary>
        private void OnCloudConfigUpdated(CloudConfigUpdatedEvent e)
        {
            CloudConnectionStatus = e.CloudConfig.IsConfigured ? "Connected" : "Not Configured";
            IsCloudConnected = e.CloudConfig.IsConfigured;
        }

        private async void InitializePublisherStatisticsAsync()
        {
            try
            {
                await LoadPublisherStatisticsAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during initial publisher statistics load", ex);
            }
        }

        /// <summary>
        /// Stores both the sortable ("s") string and the no-next-sync flag, so later reloads show
        /// the same value through GetNextSyncDisplay. Example: a null NextSync sets the flag,
        /// clears the string and shows N/A.
        /// </summary>
        private void OnScheduleChanged(ScheduleChangedEvent e)
        {
            _nextSyncDateIsoFromService = e.NextSync?.ToString("s", CultureInfo.InvariantCulture);
            _serviceReportedNoNextSync = !e.NextSync.HasValue;
            NextSync = e.NextSync.HasValue ? e.NextSync.Value.ToString("g", CultureInfo.CurrentCulture) : "N/A";
        }

        /// <summary>
        /// Updates Next sync from a service recalculation notification (explicit ISO-8601 UTC value).
        /// </summary>
        private void OnScheduleRecalculated(SyncScheduleRecalculated e)
        {
            // A null event, or a missing or unparseable string, becomes null, which
            // OnScheduleChanged records as no next sync and shows as N/A.
            DateTime? nextSync = DateTime.TryParse(
                e?.NextSyncDateIso,
                CultureInfo.InvariantCulture,
                DateTimeStyles.None,
                out DateTime parsed)
                ? parsed
                : (DateTime?)null;

            // Routed through OnScheduleChanged on the UI thread, so both kinds of schedule
            // notification update the same fields in the same way.
            InvokeOnUIThread(() => OnScheduleChanged(new ScheduleChangedEvent
            {
                NextSync = nextSync
            }));
        }

        /// <summary>
        /// Reloads the statistics when the view is reopened.
        /// </summary>
        public override Task ReloadFromSettingsAsync()
        {
            // Performs the same immediate-plus-delayed double load that follows a settings save.
            return RefreshAfterSettingsSavedAsync();
        }

        // CoreSettingsSaved can fire before the service has picked up the change; a second,
        // delayed reload covers that without an indefinite poll.
        private async Task RefreshAfterSettingsSavedAsync()
        {
            try
            {
                // Example: a save at time t reloads at once, then again about 2 seconds after the
                // first load finishes.
                await LoadPublisherStatisticsAsync().ConfigureAwait(false);
                await Task.Delay(SettingsSavedSecondaryRefreshDelay).ConfigureAwait(false);
                await LoadPublisherStatisticsAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during post-settings-saved publisher statistics refresh", ex);
            }
        }

        /// <summary>
        /// HasError has just become true, so DismissErrorCommand is re-evaluated; the run list is
        /// then refetched without waiting.
        /// </summary>
        private void OnSyncErrored(SyncErrored error)
        {
            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Error;
                LastErrorMessage = error.ErrorMessage;
                StatusText = $"Sync error: {error.ErrorMessage}";
                CurrentApplication = null;
                ((DelegateCommand)DismissErrorCommand).RaiseCanExecuteChanged();
            });
            RefreshSyncRunsInBackground();
        }

        /// <summary>
        /// Returns every progress field to its starting value, including the initial status text,
        /// and refetches the run list without waiting.
        /// </summary>
        private void OnSyncReset(SyncReset reset)
        {
            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Idle;
                StatusText = "Waiting for sync status...";
                CurrentApplication = null;
                Progress = 0;
                Total = 0;
                ProgressPercentage = 0;
                CurrentProductType = null;
                LastErrorMessage = null;
                ((DelegateCommand)DismissErrorCommand).RaiseCanExecuteChanged();
            });
            RefreshSyncRunsInBackground();
        }

        /// <summary>
        /// Resets only the error state and the status line, and notifies DismissErrorCommand that
        /// HasError is now false.
        /// </summary>
        private void DismissError()
        {
            CurrentState = SyncState.Idle;
            LastErrorMessage = null;
            StatusText = "Waiting for sync status...";
            ((DelegateCommand)DismissErrorCommand).RaiseCanExecuteChanged();
            // The run list is left as it is.
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Sync state comes from the service over HTTP so the UI process does not need to share memory with the worker.
        /// </summary>
        private async Task<SyncStatusDto> FetchSyncStatusAsync()
        {
            // Without a client, no service status is available; callers treat null as nothing
            // known.
            if (_syncStatusClient == null)
            {
                return null;
            }
            try
            {
                return await _syncStatusClient.GetSyncStatusAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                // Failures return null instead of throwing, so callers fall back to other sources;
                // only the exception message is logged.
                _uiLogger?.LogWarning("Could not fetch sync status from service: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Next sync must match <see cref="ScheduleChangedEvent.NextSync"/>. Fall back to the
        /// schedule service only when the service omitted ISO / flag.
        /// </summary>
        private string GetNextSyncDisplay()
        {
            // Order of sources: the service's string, then the no-next-sync flag, then the
            // schedule service, then N/A. It reuses the last-sync formatter, so a non-date string
            // from the service is shown as it is.
            string fromIso = FormatLastSyncDisplay(_nextSyncDateIsoFromService);
            if (fromIso != null)
            {
                return fromIso;
            }

            // An explicit no from the service takes priority over the schedule service's own
            // calculation.
            if (_serviceReportedNoNextSync)
            {
                return "N/A";
            }

            try
            {
                if (_syncScheduleService != null)
                {
                    DateTime? nextSync = _syncScheduleService.GetNextSyncDate();
                    if (nextSync.HasValue)
                    {
                        System.DateTime local = nextSync.Value;
                        // The schedule service's value is converted to local time before it is
                        // formatted with the current culture's short date-and-time pattern.
                        local = local.ToLocalTime();
                        return local.ToString("g", CultureInfo.CurrentCulture);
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
        /// Parses a sync <c>LastSyncDate</c> string (ISO-8601, e.g. service <c>DateTime.ToString("s")</c>)
        /// and formats it with the <c>"g"</c> date format and current culture. A null,
        /// empty, or <c>"N/A"</c> value yields <c>null</c> so the caller can keep its
        /// fallback; an unparseable value is returned unchanged rather than guessed.
        /// </summary>
        private static string FormatLastSyncDisplay(string rawValue)
        {
            // The N/A check ignores case, so "n/a" also yields null.
            if (string.IsNullOrWhiteSpace(rawValue)
                || string.Equals(rawValue, "N/A", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            // Parsing here uses the current culture, unlike OnScheduleRecalculated, which parses
            // with the invariant culture.
            if (!DateTime.TryParse(rawValue, out DateTime parsed))
            {
                return rawValue;
            }

            return parsed.ToString("g", CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Reads the license and sets the counts, fetches the service status to rebuild the runs
        /// and update last and next sync, then loads selection count, settings-saved time, version
        /// and cloud status. The inner try keeps a failed status step from skipping the remaining
        /// loaders; the outer catch logs any other failure at error level.
        /// </summary>
        private async Task LoadPublisherStatisticsAsync(bool forceRefreshLicense = false)
        {
            try
            {
                License license = forceRefreshLicense
                    ? await _licenseService.ForceRefreshLicense()
                    : await _licenseService.GetLicense();

                // A null license shows zero for every count and N/A for next sync.
                if (license != null)
                {
                    PublishedAppCount = license.PublishedApplicationCount.ToString();
                    PublishedUpdateCount = license.PublishedUpdateCount.ToString();
                    PublishedCveCount = license.PublishedCveCount.ToString();
                    TotalSyncs = license.TotalSyncs.ToString();
                    // First pass, using whatever next-sync fields are already stored; it is
                    // computed again after the status fetch below.
                    NextSync = GetNextSyncDisplay();
                }
                else
                {
                    PublishedAppCount = "0";
                    PublishedUpdateCount = "0";
                    PublishedCveCount = "0";
                    TotalSyncs = "0";
                    NextSync = "N/A";
                }

                // Last sync time comes from the service process.
                LastSyncDate = "N/A";
                // Declared outside the inner try so LoadLastSettingsSaved still receives it,
                // possibly null, if a later step throws.
                SyncStatusDto syncStatus = null;
                try
                {
                    syncStatus = await FetchSyncStatusAsync().ConfigureAwait(false);
                    // Called even when the status is null, which empties the run list.
                    ApplySyncRuns(syncStatus);
                    if (syncStatus != null)
                    {
                        // The DTO's value overwrites anything schedule events stored; a blank
                        // value marks the service as reporting no next sync.
                        _nextSyncDateIsoFromService = syncStatus.NextSyncDateIso;
                        _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(syncStatus.NextSyncDateIso);
                    }

                    // The service's value wins and the last completion event's date is the
                    // fallback; if both are missing, LastSyncDate stays N/A from the reset above.
                    string fromService = FormatLastSyncDisplay(syncStatus?.LastSyncDateIso)
                        ?? FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                    if (fromService != null)
                    {
                        LastSyncDate = fromService;
                    }

                    NextSync = GetNextSyncDisplay();
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning("Could not read last sync from service: " + ex.Message);
                }

                LoadProductSelectionCount();
                // The fetched status is passed in so the service's saved time can be used before
                // the registry and file fallbacks.
                LoadLastSettingsSaved(syncStatus);
                LoadInstalledVersion();
                LoadCloudConnectionStatus();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogError($"Error loading publisher statistics: {ex.Message}");
            }
        }

        /// <summary>
        /// Adds the five global application lists and, for each Intune tenant, six per-tenant
        /// lists, with null lists counting as zero. Entries are counted as they are, so an item in
        /// several lists counts once per list. Example: 3 updatable and 2 installable applications
        /// plus one tenant with 4 enabled applications and 1 enabled update gives 10.
        /// </summary>
        private void LoadProductSelectionCount()
        {
            try
            {
                CoreSettings coreSettings = _coreSettingsService.GetCoreSettings();
                int count = 0;

                if (coreSettings.UpdatableApplications != null)
                {
                    count += coreSettings.UpdatableApplications.Count;
                }

                if (coreSettings.CustomUpdatableApplications != null)
                {
                    count += coreSettings.CustomUpdatableApplications.Count;
                }

                if (coreSettings.InstallableApplications != null)
                {
                    count += coreSettings.InstallableApplications.Count;
                }

                if (coreSettings.CustomInstallableApplications != null)
                {
                    count += coreSettings.CustomInstallableApplications.Count;
                }

                if (coreSettings.WinGetInstallableApplications != null)
                {
                    count += coreSettings.WinGetInstallableApplications.Count;
                }

                if (coreSettings.IntuneTenants != null)
                {
                    foreach (Tenant tenant in coreSettings.IntuneTenants)
                    {
                        if (tenant.EnabledApplications != null)
                        {
                            count += tenant.EnabledApplications.Count;
                        }
                        if (tenant.EnabledCustomApplications != null)
                        {
                            count += tenant.EnabledCustomApplications.Count;
                        }
                        if (tenant.EnabledWinGetApplications != null)
                        {
                            count += tenant.EnabledWinGetApplications.Count;
                        }
                        if (tenant.EnabledUpdates != null)
                        {
                            count += tenant.EnabledUpdates.Count;
                        }
                        if (tenant.EnabledCustomUpdates != null)
                        {
                            count += tenant.EnabledCustomUpdates.Count;
                        }
                        if (tenant.EnabledWinGetUpdates != null)
                        {
                            count += tenant.EnabledWinGetUpdates.Count;
                        }
                    }
                }

                ProductSelectionCount = count.ToString();
            }
            catch (Exception ex)
            {
                // Any exception shows N/A rather than a partial count.
                _uiLogger?.LogWarning("Unable to load product selection count: " + ex.Message);
                ProductSelectionCount = "N/A";
            }
        }

        /// <summary>
        /// Uses the first usable source: the service's string, the LastSettingsSavedISO registry
        /// value under LocalMachine, the last write time of the settings file in the current
        /// directory, the file at CoreSettings.SettingsPath, and finally N/A.
        /// </summary>
        private void LoadLastSettingsSaved(SyncStatusDto syncStatus)
        {
            try
            {
                // An unparseable service value falls through to the registry, whereas an
                // unparseable registry value is shown as it is.
                if (!string.IsNullOrWhiteSpace(syncStatus?.LastSettingsSavedIso)
                    && DateTime.TryParse(syncStatus.LastSettingsSavedIso, out DateTime serviceSavedUtc))
                {
                    LastSettingsSaved = serviceSavedUtc.ToString("g", CultureInfo.CurrentCulture);
                    return;
                }

                string registrySaved = _registryProvider.GetRegistryValueOrDefault(
                    "LastSettingsSavedISO",
                    null,
                    RegistryBaseKey.LocalMachine);
                if (!string.IsNullOrWhiteSpace(registrySaved))
                {
                    if (DateTime.TryParse(registrySaved, out DateTime parsed))
                    {
                        LastSettingsSaved = parsed.ToString("g", CultureInfo.CurrentCulture);
                    }
                    else
                    {
                        LastSettingsSaved = registrySaved;
                    }
                    return;
                }

                // Fallback: use the settings file timestamp.
                string settingsPath = Path.Combine(FileSystem.GetCurrentDirectory(), CoreSettings.DefaultSettingsFilename);
                if (File.Exists(settingsPath))
                {
                    // Last write time is returned in local time and formatted with the current
                    // culture's short date-and-time pattern.
                    DateTime lastWriteTime = File.GetLastWriteTime(settingsPath);
                    LastSettingsSaved = lastWriteTime.ToString("g", CultureInfo.CurrentCulture);
                    return;
                }

                // The settings file may differ from the working-directory default; try CoreSettings.SettingsPath.
                CoreSettings settingsFromService = _coreSettingsService.GetCoreSettings();
                // Both an empty path and a path that does not exist fall through to N/A.
                if (!string.IsNullOrEmpty(settingsFromService.SettingsPath) && File.Exists(settingsFromService.SettingsPath))
                {
                    DateTime lastWriteTime = File.GetLastWriteTime(settingsFromService.SettingsPath);
                    LastSettingsSaved = lastWriteTime.ToString("g", CultureInfo.CurrentCulture);
                    return;
                }

                LastSettingsSaved = "N/A";
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to get last settings save date: {ex.Message}");
                LastSettingsSaved = "N/A";
            }
        }

        /// <summary>
        /// The registry Version value is shown only when it parses as a System.Version, in its
        /// normalised ToString form. Otherwise, including when reading the registry throws, the
        /// running UI's version is shown, or N/A when none is found.
        /// </summary>
        private void LoadInstalledVersion()
        {
            try
            {
                // Read from registry instead of the assembly version
                string registryVersion = _registryProvider.GetRegistryValue("Version", RegistryBaseKey.LocalMachine);
                if (!string.IsNullOrEmpty(registryVersion))
                {
                    if (System.Version.TryParse(registryVersion, out Version parsedVersion))
                    {
                        InstalledVersion = parsedVersion.ToString();
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to read installed version from registry: {ex.Message}");
            }

            System.Version uiProductVersion = UiVersionHelper.GetRunningUiVersion();
            InstalledVersion = uiProductVersion != null ? uiProductVersion.ToString() : "N/A";
        }

        /// <summary>
        /// The same configured flag drives the status text and IsCloudConnected. On failure the
        /// text becomes N/A and IsCloudConnected becomes false, which disables the details button.
        /// </summary>
        private void LoadCloudConnectionStatus()
        {
            try
            {
                bool isConfigured = _coreSettingsService.IsCloudConfigured();
                CloudConnectionStatus = isConfigured ? "Connected" : "Not Configured";

                // Update IsCloudConnected for IsEnabled binding on details button
                IsCloudConnected = isConfigured;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to get cloud connection status: {ex.Message}");
                CloudConnectionStatus = "N/A";
                IsCloudConnected = false;
            }
        }


        #endregion
    }
}
