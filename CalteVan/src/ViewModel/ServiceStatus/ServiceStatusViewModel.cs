/*
 * Drives the service status page. It mirrors live sync progress, errors and resets from the event
 * aggregator into bindable properties, and builds publisher statistics from the license service,
 * the sync status service, core settings, the registry and settings file timestamps. Statistics
 * loads are async and can overlap, so each one takes a number from two generation counters under a
 * shared lock and drops its results once a newer load or a schedule event has moved a counter on.
 * The list of active, queued and failed sync runs is rebuilt from a status fetch after errors,
 * resets, cancels and statistics loads, and at most every five seconds during progress.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using CalteVan.UIResources;
using CalteVan.ViewModel;

namespace CalteVan.ViewModel.ServiceStatus
{
    /// <summary>
    /// ViewModel for Service Status page showing sync information
    /// </summary>
    public class ServiceStatusViewModel : ViewModelBase
    {
        #region Fields
        private SyncState _currentState;
        /// <summary>
        /// Initial text; OnSyncReset and DismissError put this same string back when they return to
        /// Idle.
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
        /// Last-sync timestamp taken from a SyncCompleted event. It is kept so LastSyncDate still
        /// has a value when the service status carries none.
        /// </summary>
        private string _lastSyncDateIsoFromEvent;
        /// <summary>
        /// Next-sync timestamp cached from a schedule event or a service status fetch.
        /// GetNextSyncDisplay prefers it over asking the schedule service.
        /// </summary>
        private string _nextSyncDateIsoFromService;
        /// <summary>
        /// Set when the service or a schedule event explicitly reported no next sync.
        /// GetNextSyncDisplay then shows "N/A" instead of falling back to the schedule service.
        /// </summary>
        private bool _serviceReportedNoNextSync;
        private string _nextSync;
        
        // Publisher Statistics
        private string _publishedAppCount;
        private string _publishedUpdateCount;
        private string _publishedCveCount;
        private string _totalSyncs;
        private string _productSelectionCount;
        private string _lastSettingsSaved;
        private string _installedVersion;
        private string _cloudConnectionStatus;
        private bool _isCloudConnected;
        
        // Rolling Sync Runs
        private bool _hasRuns;
        private bool _canCancelRuns = true;
        /// <summary>
        /// Guards both generation counters, the next-sync cache fields, and the checkpoints inside
        /// LoadPublisherStatisticsAsync where results are applied.
        /// </summary>
        private readonly object _publisherStatisticsRefreshLock = new object();
        /// <summary>
        /// Wait after a SyncCompleted event before statistics are reloaded.
        /// </summary>
        private static readonly TimeSpan RegistrySettleDelay = TimeSpan.FromSeconds(3);
        /// <summary>
        /// Gap between the two statistics loads that follow a settings save.
        /// </summary>
        private static readonly TimeSpan SettingsSavedSecondaryRefreshDelay = TimeSpan.FromSeconds(2);
        /// <summary>
        /// Starts at MinValue so the first progress event always triggers a run list refresh.
        /// </summary>
        private DateTime _lastRunListRefreshUtc = DateTime.MinValue;
        /// <summary>
        /// Minimum spacing between run list refreshes triggered by progress events; ApplySyncRuns
        /// also resets the clock.
        /// </summary>
        private static readonly TimeSpan RunListProgressRefreshInterval = TimeSpan.FromSeconds(5);

        // Services
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ILicenseService _licenseService;
        private readonly IRegistry _registryProvider;
        private readonly ISyncScheduleService _syncScheduleService;
        private readonly ISyncStatusClient _syncStatusClient;
        /// <summary>
        /// Bumped by every statistics load. A load whose captured value no longer matches stops at
        /// its next checkpoint, so only the newest load writes statistics.
        /// </summary>
        private int _publisherStatisticsRefreshGeneration;
        /// <summary>
        /// Bumped by statistics loads and by schedule events. A load writes NextSync and the
        /// next-sync cache only if this still equals the value it captured, so a schedule event
        /// that arrives mid-load is not overwritten by older data.
        /// </summary>
        private int _nextSyncRefreshGeneration;
        #endregion

        #region Collections
        public ObservableCollection<SyncRunItemViewModel> SyncRuns { get; } = new ObservableCollection<SyncRunItemViewModel>();
        #endregion

        #region Constructor
        /// <summary>
        /// The license, settings and registry services are required and throw on null. Without the
        /// sync status client, cancel is never available and the run list stays empty. Without the
        /// schedule service, next sync falls back to "N/A". The constructor starts the first
        /// statistics load without awaiting it, so it returns before the statistics are filled.
        /// </summary>
        public ServiceStatusViewModel(
            AlroRex.Events.IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILicenseService licenseService,
            IRegistry registryProvider,
            ISyncScheduleService syncScheduleService = null,
            ISyncStatusClient syncStatusClient = null,
            AlroRex.Factories.ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            // Explicitly set EventAggregator from the aggregator parameter
            EventAggregator = eventAggregator;
            
            // Initialize required services
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _registryProvider = registryProvider ?? throw new ArgumentNullException(nameof(registryProvider));
            
            // Initialize optional services (can be null)
            _syncScheduleService = syncScheduleService;
            // Left null when not supplied; every use of these two services checks for null first.
            _syncStatusClient = syncStatusClient;
            
            // Initialize Commands
            InitializeCommands();
            
            // Subscribe to SyncMonitor events
            SubscribeToEvent<SyncProgressChanged>(OnSyncProgressChanged);
            // Handlers are wired before the initial load starts, so events raised during that load
            // are already handled.
            SubscribeToEvent<SyncEvent>(OnSyncEvent);
            SubscribeToEvent<SyncCompleted>(OnSyncCompleted);
            SubscribeToEvent<SyncErrored>(OnSyncErrored);
            SubscribeToEvent<SyncReset>(OnSyncReset);

            // Subscribe to standard events
            SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);
            
            // Subscribe to cloud connection events
            SubscribeToEvent<PublisherConnection>(OnPublisherConnectionChanged);
            SubscribeToEvent<CloudConfigUpdatedEvent>(OnCloudConfigUpdated);

            // Subscribe to schedule-only changed event
            SubscribeToEvent<ScheduleChangedEvent>(OnScheduleChanged);
            // Subscribe to recalculation results from service (displays new next sync)
            SubscribeToEvent<SyncScheduleRecalculated>(OnScheduleRecalculated);

            // Refresh statistics when the service reports refreshed statistics
            SubscribeToEvent<PublisherStatisticsRefreshed>(OnPublisherStatisticsRefreshed);
            
            // Initialize Publisher Statistics
            InitializePublisherStatisticsAsync();
        }
        #endregion

        #region Properties

        public SyncState CurrentState
        {
            get => _currentState;
            private set
            {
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

        public string StateDisplayText
        {
            get
            {
                switch (CurrentState)
                {
                    case SyncState.Syncing:
                        return "Syncing";
                    case SyncState.Completed:
                        return "Completed";
                    case SyncState.Error:
                        return "Error";
                    case SyncState.Idle:
                    // Any state value not listed falls through to "Idle".
                    default:
                        return "Idle";
                }
            }
        }

        public bool IsSyncing => CurrentState == SyncState.Syncing;
        public bool HasError => CurrentState == SyncState.Error;
        public bool IsIdle => CurrentState == SyncState.Idle;
        public bool IsCompleted => CurrentState == SyncState.Completed;

        #region Publisher Statistics Properties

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
        /// Fixed address that OpenCloudPortal opens in the default handler.
        /// </summary>
        public string CloudPortalUrl => "https://portal.vendor.example";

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

        public bool CanCancelRuns
        {
            get => _canCancelRuns;
            // Public setter. A change re-queries CancelRunCommand so every run's cancel button
            // picks up the new value.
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

        #endregion
        #endregion

        #region Private Methods

        private void InitializeCommands()
        {
            // Enabled only while the state is Error. The handlers that set or clear that state
            // raise CanExecuteChanged so the binding re-reads it.
            DismissErrorCommand = new DelegateCommand(DismissError, () => HasError);
            OpenCloudPortalCommand = new DelegateCommand(OpenCloudPortal);
            CancelRunCommand = new DelegateCommand<SyncRunItemViewModel>(
                ExecuteCancelRun, CanCancelRun);
        }

        private bool CanCancelRun(SyncRunItemViewModel run)
        {
            // A run can be cancelled only if it exists, has not failed, has no cancel already
            // pending, run cancellation is allowed globally and a status client was supplied.
            return run != null && !run.IsFailed && !run.CancelRequested && CanCancelRuns && _syncStatusClient != null;
        }

        /// <summary>
        /// Async void command handler. It checks the guard again because the command can be invoked
        /// even when the UI's enabled state is out of date.
        /// </summary>
        private async void ExecuteCancelRun(SyncRunItemViewModel run)
        {
            if (!CanCancelRun(run)) return;

            // The run is flagged before the service call, so its cancel button disables at once
            // and a second click cannot send a duplicate request.
            run.CancelRequested = true;
            ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged();

            try
            {
                bool accepted = await _syncStatusClient.CancelRunAsync(run.RunId).ConfigureAwait(false);
                // A rejected cancel is only logged. The pending flag stays set until the list
                // refresh below replaces the items.
                if (!accepted)
                {
                    _uiLogger?.LogWarning($"Service did not accept cancel for sync run {run.RunId}; it may have already finished");
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while cancelling sync run {run.RunId}", ex);
                InvokeOnUIThread(() =>
                {
                    // On failure the flag is cleared on the UI thread, so the user can retry the
                    // cancel.
                    run.CancelRequested = false;
                    ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged();
                });
            }

            // Runs after both success and failure, so the list shows the service's view of the run
            // after the attempt.
            await RefreshSyncRunsAsync().ConfigureAwait(false);
        }

        private async Task RefreshSyncRunsAsync()
        {
            try
            {
                // A missing client or a failed fetch gives null here. ApplySyncRuns then empties
                // the list rather than keeping stale runs.
                var status = await FetchSyncStatusAsync().ConfigureAwait(false);
                ApplySyncRuns(status);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while refreshing sync run list", ex);
            }
        }

        /// <summary>
        /// Fire-and-forget; RefreshSyncRunsAsync catches and logs its own failures.
        /// </summary>
        private void RefreshSyncRunsInBackground()
        {
            _ = RefreshSyncRunsAsync();
        }

        /// <summary>
        /// Builds the item list off the UI thread: active runs first, then queued, then failed.
        /// Null lists count as empty and null entries are skipped. A null status yields an empty
        /// list. Stamping the refresh time first also delays the next progress-triggered refresh.
        /// </summary>
        internal void ApplySyncRuns(SyncStatusDto status)
        {
            _lastRunListRefreshUtc = DateTime.UtcNow;

            var runs = new List<SyncRunItemViewModel>();

            if (status != null)
            {
                runs.AddRange((status.ActiveRuns ?? new List<SyncRunInfoDto>())
                    .Where(r => r != null)
                    .Select(r => new SyncRunItemViewModel(r)));

                runs.AddRange((status.QueuedRuns ?? new List<SyncRunInfoDto>())
                    .Where(r => r != null)
                    .Select(r => new SyncRunItemViewModel(r)));

                runs.AddRange((status.FailedRuns ?? new List<SyncRunInfoDto>())
                    .Where(r => r != null)
                    .Select(r => new SyncRunItemViewModel(r)));
            }

            InvokeOnUIThread(() =>
            {
                // The collection is replaced in full on the UI thread, so existing item view
                // models are discarded and rebuilt from the DTOs on every refresh.
                SyncRuns.Clear();

                foreach (var run in runs)
                    SyncRuns.Add(run);

                HasRuns = SyncRuns.Count > 0;
                ((DelegateCommand<SyncRunItemViewModel>)CancelRunCommand).RaiseCanExecuteChanged();
            });
        }

        private void OpenCloudPortal()
        {
            try
            {
                // UseShellExecute lets the operating system open the address in its default
                // handler rather than treating it as an executable path.
                Process.Start(new ProcessStartInfo(CloudPortalUrl)
                {
                    UseShellExecute = true
                });
            }
            catch (Exception ex)
            {
                // A launch failure is only logged; the page stays as it was.
                _uiLogger?.LogException($"while opening cloud portal '{CloudPortalUrl}'", ex);
            }
        }

        #region Event Handlers

        private void OnSyncProgressChanged(SyncProgressChanged progress)
        {
            // Any progress event forces the Syncing state, even if no start event was seen.
            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Syncing;
                CurrentProductType = progress.ProductType;
                CurrentApplication = progress.CurrentApp;
                Progress = progress.Progress;
                Total = progress.Total;
                // The cast avoids integer division. For example, 3 of 12 gives 25.0, not 0. A
                // Total of 0 shows 0 instead of dividing by zero.
                ProgressPercentage = progress.Total > 0 ? (double)progress.Progress / progress.Total * 100 : 0;
                StatusText = $"Publishing {progress.ProductType}: {progress.CurrentApp} ({progress.Progress}/{progress.Total})";
                // Clears an earlier error message once progress resumes.
                LastErrorMessage = null;
            });

            // Throttles run list refreshes. A progress event within five seconds of the last
            // refresh skips it. The timestamp is set before the background refresh starts, so
            // events that follow quickly do not start more.
            if (DateTime.UtcNow - _lastRunListRefreshUtc >= RunListProgressRefreshInterval)
            {
                _lastRunListRefreshUtc = DateTime.UtcNow;
                RefreshSyncRunsInBackground();
            }
        }

        private void OnSyncEvent(SyncEvent syncEvent)
        {
            InvokeOnUIThread(() =>
            {
                // Free-text sync events replace the status line only during an active sync; blank
                // text and null events are ignored.
                if (CurrentState == SyncState.Syncing && !string.IsNullOrWhiteSpace(syncEvent?.EventInfo))
                {
                    StatusText = syncEvent.EventInfo;
                }
            });
        }

        /// <summary>
        /// Async void event handler. It records the event's timestamp, updates the display at once,
        /// then reloads statistics after a delay.
        /// </summary>
        private async void OnSyncCompleted(SyncCompleted completed)
        {
            // A blank timestamp leaves the previous one in place instead of erasing it.
            if (!string.IsNullOrWhiteSpace(completed?.LastSyncDateIso))
            {
                _lastSyncDateIsoFromEvent = completed.LastSyncDateIso;
            }

            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Completed;
                // Uses the UI's local clock, not the service's timestamp; LastSyncDate below
                // carries the service value.
                LastSyncCompletedTime = DateTime.Now;
                ProgressPercentage = 100;
                StatusText = $"Sync completed at {DateTime.Now.ToString("g", System.Globalization.CultureInfo.CurrentCulture)}";
                CurrentApplication = null;
                LastErrorMessage = null;

                // LastSyncDate changes only when the stored value is present and not "N/A";
                // otherwise the old display stays.
                var localLastSync = FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                if (localLastSync != null)
                    LastSyncDate = localLastSync;
            });

            try
            {
                await RefreshAfterSyncCompletedAsync();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during post-sync refresh triggered by SyncCompleted event", ex);
            }
        }

        private async Task RefreshAfterSyncCompletedAsync()
        {
            try
            {
                // Waits before reloading, so the reload reads statistics written after the sync
                // finished.
                await Task.Delay(RegistrySettleDelay).ConfigureAwait(false);
                await LoadPublisherStatisticsAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during post-sync publisher statistics refresh", ex);
            }
        }

        private async void OnPublisherStatisticsRefreshed(PublisherStatisticsRefreshed e)
        {
            try
            {
                // Forces a fresh license fetch, since the notification means the cached license
                // counts may be out of date.
                await LoadPublisherStatisticsAsync(true);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during publisher statistics refresh after SignalR notification", ex);
            }
        }
        
        private async void OnCoreSettingsSaved(CoreSettingsSavedEvent e)
        {
            // Refresh publisher statistics when settings are saved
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
        /// Re-reads configuration from core settings instead of using the event's content.
        /// </summary>
        private void OnPublisherConnectionChanged(PublisherConnection e)
        {
            // Update cloud connection status immediately
            LoadCloudConnectionStatus();
        }

        /// <summary>
        /// Takes the configured flag straight from the event. "Connected" here means the cloud
        /// configuration is present, not that a connection was tested.
        /// </summary>
        private void OnCloudConfigUpdated(CloudConfigUpdatedEvent e)
        {
            // Cloud config was updated, refresh status
            CloudConnectionStatus = e.CloudConfig.IsConfigured ? "Connected" : "Not Configured";
            IsCloudConnected = e.CloudConfig.IsConfigured;
        }
        
        /// <summary>
        /// Async void so the constructor can start it. Any failure is logged, and the statistics
        /// stay at their defaults.
        /// </summary>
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
        /// Bumping the generation under the lock makes any load already in flight skip its NextSync
        /// update, so this schedule value wins. The time is stored in sortable form so
        /// FormatLastSyncDisplay can parse it back. A null NextSync sets the "no next sync" flag,
        /// which stops GetNextSyncDisplay from consulting the schedule service.
        /// </summary>
        private void OnScheduleChanged(ScheduleChangedEvent e)
        {
            lock (_publisherStatisticsRefreshLock)
            {
                _nextSyncRefreshGeneration++;
                _nextSyncDateIsoFromService = e.NextSync?.ToString("s", System.Globalization.CultureInfo.InvariantCulture);
                _serviceReportedNoNextSync = e.NextSync == null;
                NextSync = e.NextSync.HasValue
                    ? e.NextSync.Value.ToString("g", System.Globalization.CultureInfo.CurrentCulture)
                    : "N/A";
            }
        }

        private void OnScheduleRecalculated(SyncScheduleRecalculated e)
        {
            // Parsed with the invariant culture. A missing or unparseable value becomes null and
            // is shown as "N/A", the same as an explicit "no next sync".
            var parsed = DateTime.TryParse(e?.NextSyncDateIso,
                System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None,
                out var dt)
                ? (DateTime?)dt
                : null;

            InvokeOnUIThread(() =>
            {
                // Routed through OnScheduleChanged on the UI thread, so a recalculation takes the
                // same path as a direct schedule change, including the generation bump.
                OnScheduleChanged(new ScheduleChangedEvent { NextSync = parsed });
            });
        }

        /// <summary>
        /// External reloads reuse the double load done after a settings save.
        /// </summary>
        public override Task ReloadFromSettingsAsync() => RefreshAfterSettingsSavedAsync();

        private async Task RefreshAfterSettingsSavedAsync()
        {
            try
            {
                // Loads once now and again after a short delay. The second load bumps the
                // generation, so a slow first load that finishes late discards its results instead
                // of overwriting the newer ones.
                await LoadPublisherStatisticsAsync().ConfigureAwait(false);
                await Task.Delay(SettingsSavedSecondaryRefreshDelay).ConfigureAwait(false);
                await LoadPublisherStatisticsAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("during post-settings-saved publisher statistics refresh", ex);
            }
        }

        private void OnSyncErrored(SyncErrored error)
        {
            InvokeOnUIThread(() =>
            {
                CurrentState = SyncState.Error;
                // Keeps the raw message for the error panel; the status line gets a prefixed copy.
                LastErrorMessage = error.ErrorMessage;
                StatusText = $"Sync error: {error.ErrorMessage}";
                CurrentApplication = null;
                
                // Raise CanExecuteChanged for DismissErrorCommand
                ((DelegateCommand)DismissErrorCommand).RaiseCanExecuteChanged();
            });
            // Refreshes the run list so the failed run appears without waiting for a progress
            // event.
            RefreshSyncRunsInBackground();
        }

        private void OnSyncReset(SyncReset reset)
        {
            InvokeOnUIThread(() =>
            {
                // Returns every progress field to its starting value, including the product type
                // and counters.
                CurrentState = SyncState.Idle;
                StatusText = "Waiting for sync status...";
                CurrentApplication = null;
                Progress = 0;
                Total = 0;
                ProgressPercentage = 0;
                CurrentProductType = null;
                LastErrorMessage = null;
                
                // Raise CanExecuteChanged for DismissErrorCommand
                ((DelegateCommand)DismissErrorCommand).RaiseCanExecuteChanged();
            });
            RefreshSyncRunsInBackground();
        }
        #endregion

        #region Command Implementation

        /// <summary>
        /// Only leaves the error state. The run list and statistics are not reloaded.
        /// </summary>
        private void DismissError()
        {
            CurrentState = SyncState.Idle;
            LastErrorMessage = null;
            StatusText = "Waiting for sync status...";
            
            // Raise CanExecuteChanged to disable the command again
            ((DelegateCommand)DismissErrorCommand).RaiseCanExecuteChanged();
        }

        #endregion

        #region Publisher Statistics Methods

        /// <summary>
        /// Fetch sync status from the sync service
        /// </summary>
        private async Task<SyncStatusDto> FetchSyncStatusAsync()
        {
            // With no client, callers get null, which they treat as "no service data".
            if (_syncStatusClient == null)
                return null;

            try
            {
                return await _syncStatusClient.GetSyncStatusAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                // Errors are logged as warnings and turned into null, so callers never see this
                // exception.
                _uiLogger?.LogWarning($"Could not fetch sync status from service: {ex.Message}");
                return null;
            }
        }

        /// <summary>
        /// Get the next sync display string from the service cache or schedule service
        /// </summary>
        private string GetNextSyncDisplay()
        {
            // Order of preference: the cached service or schedule-event value, then an explicit
            // "none" from the service, then the schedule service's own calculation converted to
            // local time, then "N/A". FormatLastSyncDisplay is reused because the cached value has
            // the same raw form.
            var fromService = FormatLastSyncDisplay(_nextSyncDateIsoFromService);
            if (fromService != null)
                return fromService;
            if (_serviceReportedNoNextSync)
                return "N/A";

            try
            {
                if (_syncScheduleService != null)
                {
                    // Only reached when the service gave neither a time nor an explicit "none".
                    var nextSync = _syncScheduleService.GetNextSyncDate(false);
                    if (nextSync.HasValue)
                    {
                        var localTime = nextSync.Value.ToLocalTime();
                        return localTime.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Could not get next sync from schedule service: {ex.Message}");
            }

            return "N/A";
        }

        /// <summary>
        /// Returns null for blank input and for "N/A" in any letter case, so callers keep their
        /// fallback; for example "n/a" gives null. A value that parses as a date is reformatted in
        /// the current culture's short date and time. Any other text is returned unchanged.
        /// </summary>
        private static string FormatLastSyncDisplay(string rawValue)
        {
            if (string.IsNullOrWhiteSpace(rawValue) || string.Equals(rawValue, "N/A", StringComparison.OrdinalIgnoreCase))
                return null;
            if (!DateTime.TryParse(rawValue, out var dt))
                return rawValue;
            return dt.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Load publisher statistics from the license, service status, settings and registry.
        /// </summary>
        /// <param name="forceRefreshLicense">Bypass license cache (used after service notifications).</param>
        internal async Task LoadPublisherStatisticsAsync(bool forceRefreshLicense = false)
        {
            // Both counters are taken together under the lock. Every later lock block compares
            // them again and either returns or skips the NextSync writes.
            int refreshGeneration;
            int nextSyncRefreshGeneration;
            lock (_publisherStatisticsRefreshLock)
            {
                refreshGeneration = ++_publisherStatisticsRefreshGeneration;
                nextSyncRefreshGeneration = ++_nextSyncRefreshGeneration;
            }

            try
            {
                // The forced path skips the license service's cache; the awaits here resume on the
                // captured context because they lack ConfigureAwait(false).
                var license = forceRefreshLicense
                    ? await _licenseService.ForceRefreshLicense()
                    : await _licenseService.GetLicense();

                lock (_publisherStatisticsRefreshLock)
                {
                    // A newer load has started since this one began, so this license result is
                    // dropped.
                    if (refreshGeneration != _publisherStatisticsRefreshGeneration)
                        return;

                    if (license != null)
                    {
                        PublishedAppCount = license.PublishedApplicationCount.ToString();
                        PublishedUpdateCount = license.PublishedUpdateCount.ToString();
                        PublishedCveCount = license.PublishedCveCount.ToString();
                        TotalSyncs = license.TotalSyncs.ToString();
                        if (nextSyncRefreshGeneration == _nextSyncRefreshGeneration)
                            NextSync = GetNextSyncDisplay();
                    }
                    else
                    {
                        // With no license, counts show "0" rather than "N/A".
                        PublishedAppCount = "0";
                        PublishedUpdateCount = "0";
                        PublishedCveCount = "0";
                        TotalSyncs = "0";
                        if (nextSyncRefreshGeneration == _nextSyncRefreshGeneration)
                            NextSync = "N/A";
                    }
                }

                SyncStatusDto syncStatus = null;
                try
                {
                    syncStatus = await FetchSyncStatusAsync().ConfigureAwait(false);
                    lock (_publisherStatisticsRefreshLock)
                    {
                        if (refreshGeneration != _publisherStatisticsRefreshGeneration)
                            return;

                        // The same fetch feeds the run list, so each statistics load also
                        // refreshes the runs.
                        ApplySyncRuns(syncStatus);

                        // Reset first, so it stays "N/A" when neither the service nor the last
                        // SyncCompleted event has a usable value.
                        LastSyncDate = "N/A";
                        if (syncStatus != null && nextSyncRefreshGeneration == _nextSyncRefreshGeneration)
                        {
                            _nextSyncDateIsoFromService = syncStatus.NextSyncDateIso;
                            // A status without a next-sync time counts as "service reports none",
                            // so GetNextSyncDisplay will not fall back to the schedule service.
                            _serviceReportedNoNextSync = string.IsNullOrWhiteSpace(syncStatus.NextSyncDateIso);
                        }

                        // The service's timestamp wins; the one saved from the last SyncCompleted
                        // event is used only when the service has none.
                        var serviceLastSync = FormatLastSyncDisplay(syncStatus?.LastSyncDateIso)
                            ?? FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
                        if (serviceLastSync != null)
                            LastSyncDate = serviceLastSync;

                        if (nextSyncRefreshGeneration == _nextSyncRefreshGeneration)
                            NextSync = GetNextSyncDisplay();
                    }
                }
                catch (Exception ex)
                {
                    // A failure in this block is logged only. The settings-based fields below
                    // still load, and the null status makes LoadLastSettingsSaved fall back to the
                    // registry and files.
                    _uiLogger?.LogWarning($"Could not read last sync from service: {ex.Message}");
                }

                // Last checkpoint. Only the newest load reaches the synchronous settings, registry
                // and file reads below.
                lock (_publisherStatisticsRefreshLock)
                {
                    if (refreshGeneration != _publisherStatisticsRefreshGeneration)
                        return;

                    LoadProductSelectionCount();
                    LoadLastSettingsSaved(syncStatus);
                    LoadInstalledVersion();
                    LoadCloudConnectionStatus();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogError($"Error loading publisher statistics: {ex.Message}");
            }
        }
        
        /// <summary>
        /// Sums the sizes of every global selection list and every tenant's enabled lists. Null
        /// lists are skipped. For example, 3 updatable apps, 2 installable apps and one tenant with
        /// 4 enabled apps give "9". Any exception, including missing settings, shows "N/A".
        /// </summary>
        private void LoadProductSelectionCount()
        {
            try
            {
                var settings = _coreSettingsService.GetCoreSettings();
                int count = 0;
                
                // Count updatable applications
                if (settings.UpdatableApplications != null)
                    count += settings.UpdatableApplications.Count;
                if (settings.CustomUpdatableApplications != null)
                    count += settings.CustomUpdatableApplications.Count;
                
                // Count installable applications
                if (settings.InstallableApplications != null)
                    count += settings.InstallableApplications.Count;
                if (settings.CustomInstallableApplications != null)
                    count += settings.CustomInstallableApplications.Count;
                if (settings.WinGetInstallableApplications != null)
                    count += settings.WinGetInstallableApplications.Count;
                
                // Count Intune tenant applications and updates
                if (settings.IntuneTenants != null)
                {
                    foreach (var tenant in settings.IntuneTenants)
                    {
                        if (tenant.EnabledApplications != null)
                            count += tenant.EnabledApplications.Count;
                        if (tenant.EnabledCustomApplications != null)
                            count += tenant.EnabledCustomApplications.Count;
                        if (tenant.EnabledWinGetApplications != null)
                            count += tenant.EnabledWinGetApplications.Count;
                        if (tenant.EnabledUpdates != null)
                            count += tenant.EnabledUpdates.Count;
                        if (tenant.EnabledCustomUpdates != null)
                            count += tenant.EnabledCustomUpdates.Count;
                        if (tenant.EnabledWinGetUpdates != null)
                            count += tenant.EnabledWinGetUpdates.Count;
                    }
                }
                
                ProductSelectionCount = count.ToString();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to load product selection count: {ex.Message}");
                ProductSelectionCount = "N/A";
            }
        }
        
        /// <summary>
        /// Order of fallbacks: the service's timestamp if it parses, then the registry value, then
        /// the modified time of the default settings file in the current directory, then the file
        /// at the configured SettingsPath, then "N/A". An unparseable service value falls through
        /// to the next source. An unparseable registry value is shown as raw text.
        /// </summary>
        private void LoadLastSettingsSaved(SyncStatusDto syncStatus)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(syncStatus?.LastSettingsSavedIso) &&
                    DateTime.TryParse(syncStatus.LastSettingsSavedIso, out var serviceSave))
                {
                    LastSettingsSaved = serviceSave.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
                    return;
                }

                var registryValue = _registryProvider.GetRegistryValueOrDefault("LastSettingsSavedISO", null, RegistryBaseKey.LocalMachine);
                if (!string.IsNullOrWhiteSpace(registryValue))
                {
                    if (DateTime.TryParse(registryValue, out var parsed))
                    {
                        LastSettingsSaved = parsed.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
                    }
                    else
                    {
                        LastSettingsSaved = registryValue;
                    }
                    // A non-blank registry value always ends the search, whether or not it parsed.
                    return;
                }
                
                // Fallback: Check file modification time
                var baseDir = FileSystem.GetCurrentDirectory();
                var settingsPath = Path.Combine(baseDir, CoreSettings.DefaultSettingsFilename);
                
                if (File.Exists(settingsPath))
                {
                    // The file's last write time in local time stands in when no recorded save
                    // time exists.
                    var lastWrite = File.GetLastWriteTime(settingsPath);
                    LastSettingsSaved = lastWrite.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
                }
                else
                {
                    // Final fallback: check SettingsPath from CoreSettings
                    var settings = _coreSettingsService.GetCoreSettings();
                    if (!string.IsNullOrEmpty(settings.SettingsPath) && File.Exists(settings.SettingsPath))
                    {
                        var lastWrite = File.GetLastWriteTime(settings.SettingsPath);
                        LastSettingsSaved = lastWrite.ToString("g", System.Globalization.CultureInfo.CurrentCulture);
                    }
                    else
                    {
                        LastSettingsSaved = "N/A";
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to get last settings save date: {ex.Message}");
                LastSettingsSaved = "N/A";
            }
        }
        
        /// <summary>
        /// Load installed version from registry, falling back to the running UI assembly.
        /// </summary>
        private void LoadInstalledVersion()
        {
            try
            {
                // A single registry Version value is used as the installed product version.
                var registryVersionValue = _registryProvider.GetRegistryValue("Version", RegistryBaseKey.LocalMachine);
                // Only a value that Version.TryParse accepts is used. An empty, malformed or
                // unreadable value falls through to the version of the running UI.
                if (!string.IsNullOrEmpty(registryVersionValue) &&
                    Version.TryParse(registryVersionValue, out var registryVersion))
                {
                    InstalledVersion = registryVersion.ToString();
                    return;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to read installed version from registry: {ex.Message}");
            }

            var version = Helpers.UiVersionHelper.GetRunningUiVersion();
            // Shows "N/A" only when neither the registry nor the running UI yields a version.
            InstalledVersion = version != null ? version.ToString() : "N/A";
        }
        
        /// <summary>
        /// Load cloud connection status
        /// </summary>
        private void LoadCloudConnectionStatus()
        {
            try
            {
                // Reflects whether cloud settings are configured, not a live connection test.
                var isConfigured = _coreSettingsService.IsCloudConfigured();
                CloudConnectionStatus = isConfigured ? "Connected" : "Not Configured";
                IsCloudConnected = isConfigured;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"Unable to get cloud connection status: {ex.Message}");
                // On failure, the status reads "N/A" and the flag is false.
                CloudConnectionStatus = "N/A";
                IsCloudConnected = false;
            }
        }

        #endregion

        #endregion
    }
}
