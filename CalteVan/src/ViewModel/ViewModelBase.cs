using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.UIResources;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Interop;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// How serious a validation error is; an error blocks the dialog's OK/Apply.
    /// </summary>
    public enum ValidationSeverity
    {
        Warning,
        Error
    }

    /// <summary>
    /// One validation error of a view model, keyed "Category|Context|PropertyName".
    /// </summary>
    public class ValidationError
    {
        public string Key { get; set; }
        public string Category { get; set; }
        public string Context { get; set; }
        public string PropertyName { get; set; }
        public string FieldName { get; set; }
        public string ErrorMessage { get; set; }
        public ValidationSeverity Severity { get; set; }
    }

    /// <summary>
    /// Base of the settings programs' view models: change notification, change tracking, validation
    /// errors, event subscriptions and the dialog services shared by the main window with its children.
    /// </summary>
    public class ViewModelBase : BindableBase, INotifyDataErrorInfo, IDisposable
    {
        private static int _instanceCounter;

        protected readonly ILoggerFactory _loggerFactory;
        protected readonly VelverenLogger _uiLogger;
        /// <summary>The token of <see cref="CancellationTokenSource"/>, or one a subclass was given.</summary>
        protected CancellationToken _cancellationToken;

        /// <summary>The application's UI dispatcher (null outside a WPF application); service events hop onto it.</summary>
        protected System.Windows.Threading.Dispatcher _uiDispatcher => System.Windows.Application.Current?.Dispatcher;
        protected readonly ObservableCollection<ValidationError> _validationErrors = new ObservableCollection<ValidationError>();

        private readonly List<IDisposable> _subscriptions = new List<IDisposable>();
        private readonly List<ICommand> _changeTrackingDependentCommands = new List<ICommand>();
        private bool _isLoading;
        private bool _isBusy;
        private bool _isUploading;
        private bool _hasChanges;
        private bool? _dialogResult;
        private string _title;
        private bool _disposed;
        private object _windowInteropHelper;
        private CancellationTokenSource _cancellationTokenSource;
        private Task _loadOnce;
        private readonly SynchronizationContext _uiContext = SynchronizationContext.Current;

        public ViewModelBase(ILoggerFactory loggerFactory = null)
        {
            _loggerFactory = loggerFactory;
            _uiLogger = loggerFactory?.CreateInstance("RallaTix-UI");
            InstanceIdentifier = GetType().FullName + "#" + Interlocked.Increment(ref _instanceCounter);
            _validationErrors.CollectionChanged += OnValidationErrorsChanged;
            RefreshCommand = new DelegateCommand(async () => await RefreshAsync(), () => RefreshCanExecute());
        }

        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;

        /// <summary>Identifies this instance in the main window's lookup of child view models.</summary>
        public string InstanceIdentifier { get; protected set; }

        public ILoggerFactory LoggerFactory => _loggerFactory;

        public IMessageDialogService MessageDialogService { get; set; }

        public IProgressService ProgressService { get; set; }

        public IValidationService ValidationService { get; set; }

        public IEventAggregator EventAggregator { get; set; }

        public IUiUsageClient UiUsageClient { get; set; }

        public IUsageSessionClient UsageSessionClient { get; set; }

        /// <summary>Cancels the view model's service calls when its window closes.</summary>
        public CancellationTokenSource CancellationTokenSource
        {
            get => _cancellationTokenSource;
            set
            {
                _cancellationTokenSource = value;
                _cancellationToken = value?.Token ?? CancellationToken.None;
            }
        }

        /// <summary>
        /// The native owner of the view model's window. Kept in an object field so that the class
        /// loads where WPF is absent.
        /// </summary>
        public WindowInteropHelper WindowInteropHelper
        {
            get => (WindowInteropHelper)_windowInteropHelper;
            set => _windowInteropHelper = value;
        }

        /// <summary>Identifies this settings program run in the usage reports.</summary>
        public static string UsageCorrelationId { get; } = Guid.NewGuid().ToString();

        /// <summary>The feature reported when the view model's window opens; null reports none.</summary>
        public virtual string FeatureUsageKey => null;

        public string Title
        {
            get => _title;
            set => SetProperty(ref _title, value);
        }

        /// <summary>A long operation other than loading runs (a save, a check).</summary>
        public bool IsBusy
        {
            get => _isBusy;
            set => SetProperty(ref _isBusy, value);
        }

        /// <summary>Content is being uploaded.</summary>
        public bool IsUploading
        {
            get => _isUploading;
            set => SetProperty(ref _isUploading, value);
        }

        /// <summary>The view model's validation errors.</summary>
        public ObservableCollection<ValidationError> ValidationErrors => _validationErrors;

        /// <summary>The name a tab or list shows for this view model; the title unless a view model names itself.</summary>
        public virtual string DisplayName => Title;

        /// <summary>Whether the refresh command can run: not while loading, and whatever else a view model adds.</summary>
        public virtual bool RefreshCanExecute() => !IsLoading;

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (SetProperty(ref _isLoading, value))
                {
                    UpdateCommandStates(RefreshCommand);
                }
            }
        }

        /// <summary>Set by a dialog's OK (true) or Cancel (false); the view closes on a value.</summary>
        public bool? DialogResult
        {
            get => _dialogResult;
            set => SetProperty(ref _dialogResult, value);
        }

        /// <summary>Whether the view model holds edits that Apply has not saved yet.</summary>
        public virtual bool HasChanges
        {
            get => _hasChanges;
            set
            {
                if (SetProperty(ref _hasChanges, value))
                {
                    UpdateCommandStates(_changeTrackingDependentCommands.ToArray());
                }
            }
        }

        public virtual bool HasErrors => _validationErrors.Any(e => e.Severity == ValidationSeverity.Error);

        public bool HasAnyValidationErrors => _validationErrors.Count > 0;

        /// <summary>True while an error keeps the view model's values from being committed.</summary>
        public bool HasBlockingErrors => HasErrors;

        public virtual string ValidationErrorSummary => _validationErrors.Count == 0 ? string.Empty : BuildValidationErrorSummary();

        public IEnumerable GetErrors(string propertyName)
        {
            return _validationErrors
                .Where(e => string.IsNullOrEmpty(propertyName) || e.PropertyName == propertyName)
                .Select(e => e.ErrorMessage)
                .ToList();
        }

        /// <summary>Loads the view model's data; called once its view is shown.</summary>
        public virtual Task LoadAsync() => Task.CompletedTask;

        /// <summary>Reloads the view model from the saved settings (after a save or a reload).</summary>
        public virtual Task ReloadFromSettingsAsync() => Task.CompletedTask;

        /// <summary>Whether <see cref="EnsureLoadedAsync"/> has loaded the view model.</summary>
        public bool IsLoaded { get; private set; }

        /// <summary>
        /// Loads the view model once (a page or picker shown inside another window); with
        /// <paramref name="suppressErrorDialogs"/> a failure is only logged. A failed load is tried
        /// again on the next call.
        /// </summary>
        public Task EnsureLoadedAsync(bool suppressErrorDialogs = false)
        {
            return _loadOnce ??= LoadOnceAsync(suppressErrorDialogs);
        }

        private async Task LoadOnceAsync(bool suppressErrorDialogs)
        {
            IMessageDialogService dialogs = MessageDialogService;
            if (suppressErrorDialogs)
            {
                MessageDialogService = null;
            }

            try
            {
                await LoadAsync().ConfigureAwait(true);
                IsLoaded = true;
                RaisePropertyChanged(nameof(IsLoaded));
            }
            catch
            {
                _loadOnce = null;
                throw;
            }
            finally
            {
                if (suppressErrorDialogs)
                {
                    MessageDialogService = dialogs;
                }
            }
        }

        /// <summary>Runs <see cref="RefreshAsync"/> (a Refresh button).</summary>
        public ICommand RefreshCommand { get; protected set; }

        /// <summary>Reloads the view model's data (a Refresh button).</summary>
        public virtual Task RefreshAsync() => LoadAsync();

        /// <summary>
        /// Runs the action on the thread that created the view model (the UI thread), waiting for it;
        /// on that thread, or without one, it runs at once.
        /// </summary>
        protected void InvokeOnUIThread(Action action)
        {
            if (_uiContext == null || SynchronizationContext.Current == _uiContext)
            {
                action();
            }
            else
            {
                _uiContext.Send(_ => action(), null);
            }
        }

        /// <summary>
        /// Shows the wait cursor while <see cref="IsLoading"/> is set and the normal cursor otherwise
        /// (in a WPF application only).
        /// </summary>
        protected void UpdateCursor()
        {
            if (System.Windows.Application.Current == null)
            {
                return;
            }

            InvokeOnUIThread(() => Mouse.OverrideCursor = IsLoading ? Cursors.Wait : null);
        }

        /// <summary>Reports the use of a feature to the service's usage telemetry; a failure is only logged.</summary>
        public void TrackFeatureUsage(string featureKey)
        {
            if (UiUsageClient == null || string.IsNullOrWhiteSpace(featureKey))
            {
                return;
            }

            UiUsageClient.ReportFeatureUsedAsync(featureKey, UsageCorrelationId).ContinueWith(
                t => _uiLogger?.LogDebug("Reporting the use of " + featureKey + " failed: " + t.Exception?.GetBaseException().Message),
                TaskContinuationOptions.OnlyOnFaulted);
        }

        /// <summary>Hands the current settings to the view model.</summary>
        public virtual void SetSettings(CoreSettings settings)
        {
        }

        /// <summary>Marks the current values as saved.</summary>
        public virtual void ResetChangeTracking()
        {
            _wrapperHashBaseline = _wrapperHash;
            HasChanges = false;
        }

        private int _wrapperHash;
        private int _wrapperHashBaseline;

        /// <summary>The hash of the edited values, as last handed to <see cref="UpdateWrapperHash"/>.</summary>
        protected int WrapperHash => _wrapperHash;

        /// <summary>
        /// Takes the hash of the edited values: the view model has changes while it differs from the
        /// hash of the saved (or loaded) values, and the main window is told when that flips.
        /// </summary>
        protected void UpdateWrapperHash(int hash)
        {
            _wrapperHash = hash;
            bool changed = hash != _wrapperHashBaseline;
            if (changed != HasChanges)
            {
                PublishSettingsChanged(changed);
            }
        }

        /// <summary>Makes the current values the unchanged baseline (after a load or a save).</summary>
        protected void ResetWrapperChangeTracking()
        {
            ResetChangeTracking();
        }

        /// <summary>
        /// Marks the view model changed (or not) and tells the main window through the event aggregator.
        /// </summary>
        protected void PublishSettingsChanged(bool hasChanges = true)
        {
            HasChanges = hasChanges;
            EventAggregator?.Publish(new SettingsChangedEvent(GetType().Name, hasChanges));
        }

        /// <summary>
        /// Asks the main window, through the event aggregator, to save the pending settings; true
        /// when they were saved (also when no window listens).
        /// </summary>
        protected Task<bool> RequestSettingsSaveAsync()
        {
            var request = new RequestSettingsSaveEvent(GetType().Name);
            EventAggregator?.Publish(request);
            return request.SaveTask;
        }

        /// <summary>Subscribes to an event of the aggregator; the subscription ends with Dispose.</summary>
        protected void SubscribeToEvent<TEvent>(Action<TEvent> handler)
        {
            if (EventAggregator == null || handler == null)
            {
                return;
            }

            _subscriptions.Add(EventAggregator.Subscribe(handler));
        }

        /// <summary>These commands re-query CanExecute whenever HasChanges changes.</summary>
        protected void RegisterChangeTrackingDependentCommands(params ICommand[] commands)
        {
            foreach (ICommand command in commands ?? Array.Empty<ICommand>())
            {
                if (command != null && !_changeTrackingDependentCommands.Contains(command))
                {
                    _changeTrackingDependentCommands.Add(command);
                }
            }
        }

        /// <summary>Makes the bound controls re-query CanExecute of the given commands.</summary>
        protected void UpdateCommandStates(params ICommand[] commands)
        {
            foreach (ICommand command in commands ?? Array.Empty<ICommand>())
            {
                switch (command)
                {
                    case INotifyCanExecuteChanged notifying:
                        notifying.RaiseCanExecuteChanged();
                        break;
                    case Prism.Commands.DelegateCommand prismCommand:
                        prismCommand.RaiseCanExecuteChanged();
                        break;
                }
            }
        }

        /// <summary>
        /// Runs a Config API call; a failure is logged and shown as an error dialog titled
        /// <paramref name="errorTitle"/>. Returns whether the call succeeded.
        /// </summary>
        protected async Task<bool> ExecuteConfigApiCallAsync(Func<Task> call, string operation, string errorTitle)
        {
            try
            {
                await call().ConfigureAwait(true);
                return true;
            }
            catch (Exception ex)
            {
                ReportConfigApiFailure(ex, operation, errorTitle);
                return false;
            }
        }

        /// <summary>
        /// Runs a Config API call and returns its result; on a failure, logged and shown as an error
        /// dialog, it returns <paramref name="fallback"/> (the default value unless given).
        /// </summary>
        protected async Task<T> ExecuteConfigApiCallAsync<T>(Func<Task<T>> call, string operation, string errorTitle, T fallback = default)
        {
            try
            {
                return await call().ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                ReportConfigApiFailure(ex, operation, errorTitle);
                return fallback;
            }
        }

        /// <summary>
        /// Runs an operation with <see cref="IsLoading"/> set; a failure is logged and shown as an error
        /// dialog ("An error occurred " + the operation's description).
        /// </summary>
        protected async Task ExecuteWithLoadingAsync(Func<Task> action, string operation)
        {
            IsLoading = true;
            try
            {
                await action().ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                Exception inner = ex is AggregateException aggregate ? aggregate.GetBaseException() : ex;
                _uiLogger?.LogException("Error " + operation + ": " + inner.Message, inner);
                MessageDialogService?.ShowError("An error occurred " + operation + ":\n\n" + inner.Message, "Error");
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>Shows an error dialog through the dialog service.</summary>
        protected void ShowErrorDialog(string message, string title)
        {
            MessageDialogService?.ShowError(message, title);
        }

        private void ReportConfigApiFailure(Exception ex, string operation, string errorTitle)
        {
            Exception inner = ex is AggregateException aggregate ? aggregate.GetBaseException() : ex;
            _uiLogger?.LogException("Error while " + operation + ": " + inner.Message, inner);
            MessageDialogService?.ShowError("An error occurred while " + operation + ":\n\n" + inner.Message, errorTitle);
        }

        #region Validation

        /// <summary>
        /// Checks a folder path with the validation service (see IValidationService.ValidateFolderPath)
        /// and adds, replaces or removes the field's error.
        /// </summary>
        protected void ValidateAndUpdateFolderPath(string category, string context, string propertyName, string fieldName,
            string path, bool mustExist, bool allowEmpty, ValidationSeverity severity)
        {
            ValidateAndUpdateError(category, context, propertyName, fieldName,
                ValidationService?.ValidateFolderPath(path, mustExist, allowEmpty), severity);
        }

        /// <summary>
        /// Adds, replaces or (with a null or empty message) removes the error of one field.
        /// </summary>
        protected void ValidateAndUpdateError(string category, string context, string propertyName, string fieldName,
            string errorMessage, ValidationSeverity severity = ValidationSeverity.Error)
        {
            string key = category + "|" + context + "|" + propertyName;
            if (string.IsNullOrEmpty(errorMessage))
            {
                RemoveValidationError(key);
                return;
            }

            ValidationError existing = _validationErrors.FirstOrDefault(e => e.Key == key);
            if (existing != null && existing.ErrorMessage == errorMessage && existing.Severity == severity)
            {
                return;
            }

            if (existing != null)
            {
                _validationErrors.Remove(existing);
            }

            _validationErrors.Add(new ValidationError
            {
                Key = key,
                Category = category,
                Context = context,
                PropertyName = propertyName,
                FieldName = fieldName,
                ErrorMessage = errorMessage,
                Severity = severity
            });
        }

        /// <summary>A required field: an empty value is an error (of the given severity, Error unless told).</summary>
        protected void ValidateAndUpdateRequired<T>(string category, string context, string propertyName, string fieldName,
            T value, ValidationSeverity severity = ValidationSeverity.Error)
        {
            string error = ValidationService != null
                ? ValidationService.ValidateRequired(value, fieldName)
                : (value == null || (value is string text && string.IsNullOrWhiteSpace(text)) ? fieldName + " is required." : null);
            ValidateAndUpdateError(category, context, propertyName, fieldName, error, severity);
        }

        protected void RemoveValidationError(string key)
        {
            foreach (ValidationError error in _validationErrors.Where(e => e.Key == key).ToList())
            {
                _validationErrors.Remove(error);
            }
        }

        protected void ClearValidationErrors()
        {
            foreach (ValidationError error in _validationErrors.ToList())
            {
                _validationErrors.Remove(error);
            }
        }

        /// <summary>The messages of one category, one a line.</summary>
        protected string GetValidationErrorsByCategory(string category)
        {
            return string.Join(Environment.NewLine, _validationErrors
                .Where(e => e.Category == category)
                .Select(e => "• " + e.FieldName + ": " + e.ErrorMessage));
        }

        protected virtual string BuildValidationErrorSummary()
        {
            return string.Join(Environment.NewLine, _validationErrors
                .GroupBy(e => e.Category)
                .Select(g => g.Key + ":" + Environment.NewLine
                    + string.Join(Environment.NewLine, g.Select(e => "  • " + e.FieldName + ": " + e.ErrorMessage))));
        }

        protected virtual void OnValidationErrorsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            IEnumerable<string> properties = (e.NewItems?.Cast<ValidationError>() ?? Enumerable.Empty<ValidationError>())
                .Concat(e.OldItems?.Cast<ValidationError>() ?? Enumerable.Empty<ValidationError>())
                .Select(v => v.PropertyName)
                .Distinct();
            foreach (string property in properties)
            {
                ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(property));
            }

            if (e.Action == NotifyCollectionChangedAction.Reset)
            {
                ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(null));
            }

            RaisePropertyChanged(nameof(HasErrors));
            RaisePropertyChanged(nameof(HasAnyValidationErrors));
            RaisePropertyChanged(nameof(ValidationErrorSummary));
            EventAggregator?.Publish(new ValidationStateChangedEvent(InstanceIdentifier, HasErrors));
        }

        #endregion

        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            _disposed = true;
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
            {
                return;
            }

            foreach (IDisposable subscription in _subscriptions)
            {
                subscription?.Dispose();
            }

            _subscriptions.Clear();
            _validationErrors.CollectionChanged -= OnValidationErrorsChanged;
        }
    }
}
