/*
 * Shows the applications returned by the ConfigMgr service as a sorted, searchable list and runs
 * bulk actions on the user's selection. LoadAsync fetches the data under a cancelable progress
 * dialog, wraps each record in SmsApplicationWrapper and replaces the list contents. The list is
 * sorted by publisher, and the search text filters it on publisher, title or version. Delete
 * Deployments, Delete Applications and Extract Content each take the current selection and, for
 * the deletes, report per-application outcomes in list dialogs. IsLoading, the selection and
 * _loadCts are the shared state that the command predicates, the delete loops and the cancel path
 * read or change.
 */
using AlroRex.Services.Interfaces;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.Wrapper.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using static PelbeFen.Enums;
using CalteVan.UIResources;
using AlroRex.Factories;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.ConfigMgr
{
    /// <summary>
    /// Items, SelectedItems, SelectedItemsCount, IsLoading, RefreshView and RefreshCommand all come
    /// from the base collection class; this class supplies the filter, the load and the commands.
    /// </summary>
    public class ConfigMgrAppManagerViewModel : CollectionViewModelBase<SmsApplicationWrapper>
    {
        private readonly IConfigMgrService _configMgrService;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IProgressService _progressService;
        private string _searchText;
        private string _smsProviderDisplayName;
        private string _lastRefreshTime;
        /// <summary>
        /// Holds the source created by the most recent load run, so CancelOngoingOperations can
        /// stop it; it is null until the first load starts.
        /// </summary>
        private CancellationTokenSource _loadCts;

        public override string FeatureUsageKey => "ConfigMgrAppManager";

        public ConfigMgrAppManagerViewModel(
            IConfigMgrService configMgrService,
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IProgressService progressService,
            ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _configMgrService = configMgrService;
            _coreSettingsService = coreSettingsService;
            _subFormFactory = subFormFactory;
            _progressService = progressService;

            // Sorting automatically applied via View when items are added
            View.SortDescriptions.Add(new SortDescription(nameof(SmsApplicationWrapper.Publisher), ListSortDirection.Ascending));

            // Set the connected SMS Provider Name immediately (synchronously, not via LoadAsync)
            UpdateSmsProviderDisplayName();

            // InitializeCommands must run before UpdateCommandStates, because the latter casts
            // every command property to DelegateCommand and would hit a null reference on an unset
            // one.
            InitializeCommands();
            UpdateCommandStates();
        }

        /// <summary>
        /// Updates the SMS Provider display name from settings
        /// </summary>
        private void UpdateSmsProviderDisplayName()
        {
            // Any exception from the settings service is logged and shown as "Unknown", so
            // construction of the view model never fails here.
            try
            {
                var settings = _coreSettingsService.GetCoreSettings();
                // A null settings object yields null through ?. and so falls to "Not Connected",
                // the same as a blank provider name.
                if (!string.IsNullOrWhiteSpace(settings?.SmsProviderName))
                {
                    var siteId = !string.IsNullOrWhiteSpace(settings.SmsSiteId)
                        ? $" ({settings.SmsSiteId})"
                        : string.Empty;
                    // For example, a provider name of "SRV01" is shown as "SMS Provider: SRV01".
                    SmsProviderDisplayName = $"SMS Provider: {settings.SmsProviderName}";
                }
                else
                {
                    SmsProviderDisplayName = "SMS Provider: Not Connected";
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error getting SMS Provider name", ex);
                SmsProviderDisplayName = "SMS Provider: Unknown";
            }
        }

        /// <summary>
        /// Exposes the same collection as Items, so bindings and the Select All predicate see every
        /// loaded application, filtered or not.
        /// </summary>
        public ObservableCollection<SmsApplicationWrapper> Applications => Items;

        public string SearchText
        {
            get => _searchText;
            set
            {
                // Runs only when SetProperty reports a change; RefreshView re-applies
                // FilterMethod, and FilteredCount is raised so a bound count follows the new
                // filter.
                if (SetProperty(ref _searchText, value))
                {
                    RefreshView();
                    RaisePropertyChanged(nameof(FilteredCount));
                }
            }
        }

        public string SmsProviderDisplayName
        {
            get => _smsProviderDisplayName;
            private set => SetProperty(ref _smsProviderDisplayName, value);
        }

        public string LastRefreshTime
        {
            get => _lastRefreshTime;
            private set => SetProperty(ref _lastRefreshTime, value);
        }

        public ICommand SelectAllCommand { get; private set; }
        public ICommand SelectNoneCommand { get; private set; }
        public ICommand ExtractContentCommand { get; private set; }
        public ICommand DeleteDeploymentsCommand { get; private set; }
        public ICommand DeleteApplicationsCommand { get; private set; }
        public ICommand CloseCommand { get; private set; }

        public event EventHandler RequestClose;

        /// <summary>
        /// The selection feeds the Select None, Extract, Delete Deployments and Delete Applications
        /// predicates, so their enabled state is re-queried on every selection change.
        /// </summary>
        protected override void OnSelectionChanged()
        {
            base.OnSelectionChanged();
            UpdateCommandStates();
        }

        private void InitializeCommands()
        {
            SelectAllCommand = new DelegateCommand(
                SelectAll,
                () => Applications.Count > 0);

            SelectNoneCommand = new DelegateCommand(
                SelectNone,
                () => SelectedItemsCount > 0);

            // The async lambda is handed to DelegateCommand as an action, so exceptions inside
            // ExtractContentExecuteAsync are caught there rather than by the command.
            ExtractContentCommand = new DelegateCommand(
                async () => await ExtractContentExecuteAsync(),
                () => !IsLoading && SelectedItemsCount >= 1);

            // Needs at least one selected application with a positive Deployments count, as
            // checked by HasDeploymentsToDelete.
            DeleteDeploymentsCommand = new DelegateCommand(
                async () => await DeleteDeploymentsExecuteAsync(),
                () => !IsLoading && SelectedItemsCount > 0 && HasDeploymentsToDelete());

            // One blocked application disables the command for the whole selection; see
            // CanDeleteApplications.
            DeleteApplicationsCommand = new DelegateCommand(
                async () => await DeleteApplicationsExecuteAsync(),
                () => !IsLoading && SelectedItemsCount > 0 && CanDeleteApplications());

            CloseCommand = new DelegateCommand(CloseExecute);
        }

        private bool HasDeploymentsToDelete()
        {
            if (SelectedItems == null) return false;
            // For example, selecting apps with 0, 0 and 3 deployments returns true; all zero
            // returns false.
            return SelectedItems.Any(app => app.Deployments > 0);
        }

        /// <summary>
        /// Returns false if any selected item has dependent deployment types or task sequences;
        /// e.g. three selected apps where one has DependentTaskSequences = 2 disables deletion for
        /// all three.
        /// </summary>
        private bool CanDeleteApplications()
        {
            if (SelectedItems == null) return false;
            // Check that none of the selected applications have dependent deployment types or task sequences
            return !SelectedItems.Any(app => app.DependentDeploymentTypes > 0 || app.DependentTaskSequences > 0);
        }

        /// <summary>
        /// A blank or whitespace search shows every item; otherwise the match is a case-insensitive
        /// substring test, and a null field counts as no match. For example, "ado" matches
        /// Publisher "Adobe".
        /// </summary>
        public override bool FilterMethod(SmsApplicationWrapper app)
        {
            if (string.IsNullOrWhiteSpace(SearchText))
                return true;

            var searchLower = SearchText.ToLower();
            return (app.Publisher?.ToLower().Contains(searchLower) ?? false) ||
                   (app.Title?.ToLower().Contains(searchLower) ?? false) ||
                   (app.Version?.ToLower().Contains(searchLower) ?? false);
        }

        /// <summary>
        /// Runs the fetch inside a modal, cancelable progress operation and swaps the list contents
        /// only after data arrives; cancellation clears the list and other errors show a dialog.
        /// </summary>
        public override async Task LoadAsync()
        {
            try
            {
                // Start a single global activity scope for the entire load operation
                await _progressService.RunAsync(
                    new ProgressOptions
                    {
                        Title = "Loading Applications",
                        Message = "Please wait while applications are being loaded from ConfigMgr...",
                        IsIndeterminate = true,
                        IsCancelable = true,
                        BlockOwnerInput = true
                    },
                    async (ct) =>
                    {
                        // Get new data from service on background thread with cancellation
                        var cts = _loadCts = new CancellationTokenSource();
                        // The token passed in by the progress service and the local _loadCts token
                        // are combined, so both the dialog's cancel button and
                        // CancelOngoingOperations stop the wait.
                        CancellationToken linkedToken;
                        if (ct != null && ct.CanBeCanceled)
                        {
                            // Create a linked token source that cancels when either token is cancelled
                            var linkedCts = CancellationTokenSource.CreateLinkedTokenSource(ct, cts.Token);
                            linkedToken = linkedCts.Token;
                        }
                        else
                        {
                            linkedToken = cts.Token;
                        }

                        // The service call itself is blocking and does not observe the token;
                        // RunCancellableAsync lets the await end at once on cancellation while the
                        // call finishes on its own in the background.
                        var apps = await RunCancellableAsync(() => 
                        {
                            linkedToken.ThrowIfCancellationRequested();
                            return _configMgrService.GetApplicationDTOs();
                        }, linkedToken);
                        // Clearing happens only after the fetch returns, so a failed fetch leaves
                        // the previous list in place; a cancelled one is emptied in the catch
                        // below.
                        ClearItems();
                        AddItems(apps.Select(app => new SmsApplicationWrapper(app)));
                    },
                    this.GetOwnerWindow());
            }
            catch (OperationCanceledException)
            {

                       // A canceled task from RunCancellableAsync surfaces as
                       // OperationCanceledException and lands here rather than in the general
                       // error handler.
                       _uiLogger?.LogInformation("ConfigMgrAppManagerViewModel: Load operation was cancelled by user");
                try
                {
                    Applications.Clear();
                }
                catch
                {
                    // Ignore errors when clearing collection after cancellation
                }
            }
            catch (Exception ex)
            {
                // Any other failure from the fetch or the wrapping is logged and shown; the
                // existing items are left as they were.
                _uiLogger?.LogException("Error loading applications", ex);
                MessageDialogService.ShowError($"Failed to load applications: {ex.Message}", "Load Error");
            }
            finally
            {
                // Runs on every outcome; the delete paths set IsLoading to true and rely on this
                // reset when they call LoadAsync.
                IsLoading = false;
                UpdateCommandStates();
               
            }
        }

        /// <summary>
        /// Runs synchronous work on a background thread but respects cancellation requests.
        /// This ensures that UI cancellation works immediately even when operations are blocking.
        /// </summary>
        /// <summary>Cancels a running load.</summary>
        public void CancelOngoingOperations() => _loadCts?.Cancel();

       /// <summary>
       /// Returns a task that completes with the work's result, its exceptions, or as canceled when
       /// ct fires first, whichever happens first.
       /// </summary>
       private static Task<T> RunCancellableAsync<T>(Func<T> work, CancellationToken ct)
       {
            // The work is started without the token, so it always runs to its end even after the
            // returned task has been canceled.
            var task = Task.Run(work);
            // RunContinuationsAsynchronously keeps the awaiting code from running inline on the
            // thread that calls TrySet, such as the token's cancel callback.
            var tcs = new TaskCompletionSource<T>(TaskCreationOptions.RunContinuationsAsynchronously);

            // If ct is already canceled, Register runs the callback immediately and the returned
            // task is canceled before the work ends.
            var registration = ct.Register(() =>
            {
                tcs.TrySetCanceled(ct);
            });

            // The Try methods make the race with the cancel callback harmless: whichever completes
            // tcs first wins and the other call is ignored.
            task.ContinueWith(t =>
            {
                // Disposing the registration here stops a later cancel from touching a task that
                // has already been completed.
                registration.Dispose();
                if (t.IsFaulted)
                {
                    // Passing InnerExceptions rather than the AggregateException lets the awaiting
                    // caller see the service's own exception type.
                    tcs.TrySetException(t.Exception.InnerExceptions);
                }
                else if (t.IsCanceled)
                {
                    tcs.TrySetCanceled();
                }
                else
                {
                    tcs.TrySetResult(t.Result);
                }
            }, TaskScheduler.Default);

            // Prevent unobserved task exceptions when caller cancels early
            task.ContinueWith(t => { var _ = t.Exception; }, CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.Default);

            return tcs.Task;
       }

        /// <summary>
        /// Opens the bulk extract window modally for the selected applications; nothing inside is
        /// awaited, so it completes synchronously.
        /// </summary>
        private async Task ExtractContentExecuteAsync()
        {
            try
            {
                // Get list of selected applications
                var selectedApps = SelectedItems.ToList();

                if (selectedApps == null || !selectedApps.Any())
                {
                    MessageDialogService.ShowError("Please select one or more applications to extract content.", "No Applications Selected");
                    return;
                }

                // Open bulk extract window with selected applications
                var bulkExtractView = _subFormFactory.CreateConfigMgrBulkExtractView(selectedApps);
                // ShowDialog blocks until the extract window closes, and errors thrown while
                // opening it are reported by the catch below.
                bulkExtractView.OwnedBy(this).ShowDialog();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error extracting content", ex);
                MessageDialogService.ShowError($"Failed to extract content: {ex.Message}", "Extract Error");
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        /// Deletes deployments one application at a time, collects successes and failures, shows a
        /// summary, then reloads the list from the service.
        /// </summary>
        internal async Task DeleteDeploymentsExecuteAsync()
        {
            if (SelectedItems == null || SelectedItemsCount == 0) return;

            // Filter to only applications with deployments
            var appsWithDeployments = SelectedItems.Where(app => app.Deployments > 0).ToList();

            // The command predicate already requires this, but the method is internal and can be
            // called directly, so the check is repeated.
            if (!appsWithDeployments.Any())
            {
                MessageDialogService.Show("No deployments exist for the selected application(s).", "No Deployments");
                return;
            }

            var result = MessageDialogService.Show(
                $"Are you sure you want to delete all deployments for {appsWithDeployments.Count} application(s)?",
                "Delete Deployments",
                MessageDialogButton.YesNo);

            // Any answer other than Yes, including closing the dialog, leaves everything
            // unchanged.
            if (result != MessageDialogResult.Yes) return;

            var deletedApps = new List<string>();
            var failedApps = new List<(string appName, string reason)>();
 
            try
            {

                // Show global activity scope for the entire delete operation
                using (_progressService.BeginScope(new ProgressOptions
                {
                    Title = "Deleting Deployments",
                    Message = "Please wait while deployments are being deleted...",
                    IsIndeterminate = false,
                    BlockOwnerInput = true
                }, this.GetOwnerWindow()))
                {
                    // Set inside the progress scope; reset by LoadAsync's finally and again by
                    // this method's finally.
                    IsLoading = true;
                  

                    // Process each application
                    int processedCount = 0;
                    // A failure for one application is caught inside the loop, so the remaining
                    // applications are still processed.
                    foreach (var app in appsWithDeployments)
                    {
                        try
                        {
                            // Update progress indicator
                            _progressService.SetMessage($"Deleting deployments for {app.Publisher} {app.Title}...");
                            // Progress is reported before each item; with 4 applications it shows
                            // 0, 25, 50 and 75, then 100 after the loop.
                            _progressService.SetProgress((double)processedCount / appsWithDeployments.Count * 100);

                            // Delete deployments on background thread
                            var deletedCount = await Task.Run(() => _configMgrService.DeleteDeployments(app.ModelName));

                            // Update the deployments count in the UI by subtracting the deleted count
                            app.Deployments = Math.Max(0, app.Deployments - deletedCount);

                            deletedApps.Add($"{app.Publisher} {app.Title}");
                        }
                        catch (Exception appEx)
                        {
                            _uiLogger?.LogException($"Error deleting deployments for {app.Title}", appEx);
                            failedApps.Add(($"{app.Publisher} {app.Title}", appEx.Message));
                        }
                        finally
                        {
                            // Incrementing in finally advances progress for failed applications
                            // too.
                            processedCount++;
                        }
                    }

                    _progressService.SetMessage("Deployment deletion complete");
                    _progressService.SetProgress(100);
                }

                // Show detailed summary
                if (failedApps.Any())
                {
                    // When some fail, the success list is shown first and the failures, each with
                    // its reason, in a second dialog.
                    if (deletedApps.Any())
                    {
                        MessageDialogService.ShowList(
                            deletedApps,
                            $"Successfully deleted deployments for {deletedApps.Count} application(s):");
                    }

                    var failureMessages = failedApps.Select(x => $"{x.appName} - Reason: {x.reason}").ToList();
                    MessageDialogService.ShowList(
                        failureMessages,
                        "Deletion Failures");
                }
                else if (deletedApps.Any())
                {
                    MessageDialogService.ShowList(
                        deletedApps,
                        $"Successfully deleted deployments for {deletedApps.Count} application(s):");
                }

                // Reload applications
                await LoadAsync();
            }
            catch (Exception ex)
            {
                // Reached for errors outside the per-application handling, such as opening the
                // progress scope or showing a dialog.
                _uiLogger?.LogException("Error deleting deployments", ex);
                MessageDialogService.ShowError($"Failed to delete deployments: {ex.Message}", "Delete Error");
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        /// Unlike deployment deletion, this removes the deleted wrappers from the list instead of
        /// reloading, and shows the summary from finally.
        /// </summary>
        internal async Task DeleteApplicationsExecuteAsync()
        {
            // Repeats the selection check because the method is internal and can be called without
            // going through the command.
            if (SelectedItems == null || SelectedItemsCount == 0) return;

            var result = MessageDialogService.ShowQuestion(
                $"Are you sure you want to delete {SelectedItemsCount} application(s)?",
                "Delete Applications",
                MessageDialogButton.YesNo);

            if (result != MessageDialogResult.Yes) return;
         
            // Snapshot of the selection, so removing items later does not change the collection
            // being iterated.
            var appsToDelete = SelectedItems.ToList();
            var deletedApps = new List<string>();
            var failedApps = new List<(string appName, string reason)>();

            try
            {
                // Show global activity scope for the entire delete operation
                using (_progressService.BeginScope(new ProgressOptions
                {
                    Title = "Deleting Applications",
                    Message = "Please wait while applications are being deleted...",
                    IsIndeterminate = false,
                    BlockOwnerInput = true
                }, this.GetOwnerWindow()))
                {
                    IsLoading = true;
                    

                    // Process each application
                    int processedCount = 0;
                    // Only applications whose delete call returned without an exception are
                    // collected here for removal from the list.
                    var successfullyDeletedApps = new List<SmsApplicationWrapper>();

                    foreach (var app in appsToDelete)
                    {
                        try
                        {
                            // Update progress indicator
                            _progressService.SetMessage($"Deleting {app.Publisher} {app.Title}...");
                            _progressService.SetProgress((double)processedCount / appsToDelete.Count * 100);

                            // Delete application (and its content) on background thread
                            await Task.Run(() => _configMgrService.DeleteApplication(app.ModelName));

                            successfullyDeletedApps.Add(app);
                            deletedApps.Add($"{app.Publisher} {app.Title}");
                        }
                        catch (Exception appEx) when (appEx.Message.Contains("Lock could not be obtained"))
                        {
                            // A message containing "Lock could not be obtained" is reported with
                            // this reason instead of the raw exception text.
                            var reason = "Lock could not be obtained. Application may be open in the ConfigMgr Console. Please check and try again.";
                            _uiLogger?.LogException($"Error deleting application {app.Title} - locked in console", appEx);
                            failedApps.Add(($"{app.Publisher} {app.Title}", reason));
                        }
                        catch (Exception appEx)
                        {
                            _uiLogger?.LogException($"Error deleting application {app.Title}", appEx);
                            failedApps.Add(($"{app.Publisher} {app.Title}", appEx.Message));
                        }
                        finally
                        {
                            processedCount++;
                        }
                    }

                    // Remove successfully deleted apps from the collection
                    if (successfullyDeletedApps.Any())
                    {
                        // Removal happens once after the loop, so the list and selection do not
                        // change while applications are still being processed.
                        RemoveItems(successfullyDeletedApps);
                    }

                    _progressService.SetMessage("Application deletion complete");
                    _progressService.SetProgress(100);
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error deleting applications", ex);
                MessageDialogService.ShowError($"Failed to delete applications: {ex.Message}", "Delete Error");
            }
            finally
            {
                // Command states are refreshed here because no reload follows; the summary runs in
                // finally so it also appears after an outer error dialog.
                IsLoading = false;
                UpdateCommandStates();

                // Show detailed summary
                if (failedApps.Any())
                {
                    // Successes are listed before failures, matching the summary after deployment
                    // deletion.
                    if (deletedApps.Any())
                    {
                        MessageDialogService.ShowList(
                            deletedApps,
                            $"Successfully deleted {deletedApps.Count} application(s):");
                    }

                    var failureMessages = failedApps.Select(x => $"{x.appName} - Reason: {x.reason}").ToList();
                    MessageDialogService.ShowList(
                        failureMessages,
                        "Deletion Failures");
                }
                else if (deletedApps.Any())
                {
                    MessageDialogService.ShowList(
                        deletedApps,
                        $"Successfully deleted {deletedApps.Count} application(s):");
                }
            }
        }

        /// <summary>
        /// Cancels any running load first, then raises RequestClose for whoever owns the window to
        /// close it.
        /// </summary>
        private void CloseExecute()
        {
            CancelOngoingOperations();
            RequestClose?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Re-queries every command's predicate, including the base RefreshCommand; each property
        /// must hold a DelegateCommand or the cast throws.
        /// </summary>
        private void UpdateCommandStates()
        {
            ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)SelectAllCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)SelectNoneCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ExtractContentCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)DeleteDeploymentsCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)DeleteApplicationsCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)CloseCommand).RaiseCanExecuteChanged();
        }
    }
}
