/*
 * Backs a dialog where the ConfigMgr SMS Provider server name, impersonation flag and credentials
 * are edited, tested, saved and used to import a security role. LoadSettings copies the stored
 * core settings into backing fields, and user edits go through property setters that mark the form
 * changed, clear the verified flag and re-run validation. The Test Connection, OK, Apply, Import
 * Role and Cancel commands read four flags to decide CanExecute: IsTesting, HasChanges,
 * _currentSettingsVerified and _saveBlockedUntilReload, plus the session's read-only state.
 * InitializeCommands has to run before any setter or validation, because those refresh every
 * command's CanExecute. A successful save publishes CoreSettingsUpdatedEvent, and a save conflict
 * blocks OK and Apply until the settings are reloaded.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security;
using System.Threading.Tasks;
using System.Windows.Input;
using SoltaTo;
using AlroRex;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using CalteVan.Services;
using CalteVan.Services.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using static PelbeFen.Enums;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.ConfigMgr
{
    /// <summary>
    /// ViewModel for the SMS provider connection dialog, responsible for setting up the connection to the ConfigMgr
    /// </summary>
    public class SmsProviderConnectionViewModel : ViewModelBase
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IConfigMgrService _configMgrService;
        /// <summary>
        /// Used only by ImportRoleExecuteAsync, to check whether the admin role exists and to
        /// import it.
        /// </summary>
        private readonly ISmsProviderRepository _configMgrSmsProviderHelper;
        private readonly IUiSessionStateService _uiSessionState;
        /// <summary>
        /// True once any edit differs from what was last loaded or saved. Apply needs it, and
        /// SaveIfNeeded treats false as nothing to write.
        /// </summary>
        private bool _hasChanges;
        private string _smsProviderName;
        private bool _useImpersonation;
        private string _smsLogin;
        private string _smsPassword;
        /// <summary>
        /// Set only through CheckIfLocalMachine. When true, the impersonation and credential fields
        /// are disabled, and they are cleared on save.
        /// </summary>
        private bool _isLocalMachine;
        private bool _isTesting;
        /// <summary>
        /// True right after a load, a successful save or a successful Test Connection. Any edit to
        /// name, impersonation or credentials sets it back to false, and OK/Apply then stay
        /// disabled while HasChanges is true.
        /// </summary>
        private bool _currentSettingsVerified;
        /// <summary>
        /// Set after a Conflict save failure so OK and Apply stay disabled. Only LoadSettings
        /// clears it.
        /// </summary>
        private bool _saveBlockedUntilReload;

        /// <inheritdoc />
        public override string FeatureUsageKey => "ConfigMgrProviderConnection";

        public SmsProviderConnectionViewModel(
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            IConfigMgrService configMgrService,
            ISmsProviderRepository configMgrSmsProviderHelper,
            IValidationService? validationService = null,
            IUiSessionStateService? uiSessionState = null,
            ILoggerFactory? loggerFactory = null) : base(loggerFactory)
        {
            _eventAggregator = eventAggregator;

            _coreSettingsService = coreSettingsService;
            _configMgrService = configMgrService;
            _configMgrSmsProviderHelper = configMgrSmsProviderHelper;
            ValidationService = validationService;

            // When no session service is injected, the shared guard's current instance is used.
            // The same instance is later unsubscribed in Dispose.
            _uiSessionState = uiSessionState ?? ReadOnlySessionGuard.Current;
            if (_uiSessionState != null)
            {
                // The subscription keeps CanExecute in step with read-only toggles made elsewhere
                // in the session.
                _uiSessionState.ReadOnlyChanged += OnReadOnlyChanged;
            }
            // Explicitly ensure collection changes trigger the property update
            _validationErrors.CollectionChanged += OnValidationErrorsChanged;

            // Must come before LoadSettings, because loading calls ValidateSmsProviderSettings,
            // which casts and refreshes every command. Null commands would throw there.
            InitializeCommands();
            LoadSettings();
            ValidateSmsProviderSettings();
        }

        #region Properties
        public bool HasChanges
        {
            get => _hasChanges;
            set
            {
                if (SetProperty(ref _hasChanges, value))
                {
                    RaiseCommandsCanExecuteChanged();
                }
            }
        }

        public string SmsProviderName
        {
            get => _smsProviderName;
            set
            {
                // The steps run in order: verification is cleared, the form is marked changed,
                // local-machine detection runs (and may wipe credentials), and then validation
                // reflects the new state.
                if (SetProperty(ref _smsProviderName, value))
                {
                    InvalidateVerification();
                    HasChanges = true;
                    CheckIfLocalMachine();
                    ValidateSmsProviderSettings();
                }
            }
        }

        public bool UseImpersonation
        {
            get => _useImpersonation;
            set
            {
                if (SetProperty(ref _useImpersonation, value))
                {
                    InvalidateVerification();
                    // Turning impersonation off clears the stored login and password. Writing the
                    // backing fields skips the SmsLogin/SmsPassword setters and their extra
                    // invalidate and validate passes.
                    if (!value)
                    {
                        _smsLogin = string.Empty;
                        _smsPassword = string.Empty;
                        RaisePropertyChanged(nameof(SmsLogin));
                        RaisePropertyChanged(nameof(SmsPassword));
                    }
                    HasChanges = true;
                    // CredentialsEnabled is computed from UseImpersonation, so its binding has to
                    // be notified by hand.
                    RaisePropertyChanged(nameof(CredentialsEnabled));
                    ValidateSmsProviderSettings();
                }
            }
        }

        public string SmsLogin
        {
            get => _smsLogin;
            set
            {
                // Each credential edit invalidates the last successful test, so OK cannot commit
                // credentials that were never tested.
                if (SetProperty(ref _smsLogin, value))
                {
                    InvalidateVerification();
                    HasChanges = true;
                    ValidateSmsProviderSettings();
                }
            }
        }

        public string SmsPassword
        {
            get => _smsPassword;
            set
            {
                if (SetProperty(ref _smsPassword, value))
                {
                    InvalidateVerification();
                    HasChanges = true;
                    ValidateSmsProviderSettings();
                }
            }
        }

        /// <summary>
        /// Indicates whether the specified SMS Provider server name is the local machine
        /// </summary>
        public bool IsLocalMachine
        {
            get => _isLocalMachine;
            private set
            {
                // The private setter raises change notices for the two computed enablement
                // properties that depend on this flag.
                if (SetProperty(ref _isLocalMachine, value))
                {
                    RaisePropertyChanged(nameof(ImpersonationEnabled));
                    RaisePropertyChanged(nameof(CredentialsEnabled));
                }
            }
        }

        public bool IsTesting
        {
            get => _isTesting;
            set
            {
                // While a test or role import runs, every command is refreshed so that all except
                // Cancel's own rule see the busy state.
                if (SetProperty(ref _isTesting, value))
                {
                    RaiseCommandsCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Indicates whether credential fields should be enabled. Disabled when impersonation is off or target is local machine.
        /// </summary>
        public bool CredentialsEnabled => UseImpersonation && !IsLocalMachine;

        /// <summary>
        /// Indicates whether the impersonation checkbox should be enabled. Disabled when the target is local machine.
        /// </summary>
        public bool ImpersonationEnabled => !IsLocalMachine;
        #endregion

        #region Validation Properties

        /// <summary>
        /// Indicates whether there are any validation errors in the SMS Provider section.
        /// </summary>
        public bool HasSmsProvValidationErrors => _validationErrors.Any(e => e.Category == "SMS Provider Settings");

        /// <summary>
        /// Gets the validation error messages for the SMS Provider section.
        /// </summary>
        public string SmsProvValidationErrors => GetValidationErrorsByCategory("SMS Provider Settings");

        #endregion

        #region Commands
        public ICommand TestConnectionCommand { get; private set; }
        public ICommand ImportRoleCommand { get; private set; }
        public ICommand OkCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }
        public ICommand ApplyCommand { get; private set; }
        #endregion
        /// <summary>
        /// All errors are cleared and rebuilt on each call. The server name is always required, but
        /// login and password are required only when impersonation is on and the target is remote.
        /// Example: impersonation on, remote server, empty password gives one Password error, which
        /// disables Test Connection.
        /// </summary>
        private void ValidateSmsProviderSettings()
        {
            ClearValidationErrors();
            //Required fields
            ValidateAndUpdateRequired("SMS Provider Settings", "SMS Provider Server Name", nameof(SmsProviderName), "SMS Provider Server Name", SmsProviderName?.Trim(), ValidationSeverity.Error);
            //Required when impresonation is enabled
            if (UseImpersonation && !IsLocalMachine)
            {
                ValidateAndUpdateRequired("SMS Provider Settings", "User Name", nameof(SmsLogin), "User Name", SmsLogin?.Trim(), ValidationSeverity.Error);
                ValidateAndUpdateRequired("SMS Provider Settings", "Password", nameof(SmsPassword), "Password", SmsPassword?.Trim(), ValidationSeverity.Error);
            }
            else
            {
                // Error keys use the form "Category|Field|Property", so these remove the
                // credential entries when credentials are not needed.
                RemoveValidationError($"SMS Provider Settings|User Name|{nameof(SmsLogin)}");
                RemoveValidationError($"SMS Provider Settings|Password|{nameof(SmsPassword)}");
            }
            // Raise property notifications to update the UI
            RaisePropertyChanged(nameof(HasSmsProvValidationErrors));
            RaisePropertyChanged(nameof(SmsProvValidationErrors));        
      
            // The validation result feeds CanExecuteTestConnection and CanExecuteOkApply, so the
            // commands are refreshed after every pass.
            RaiseCommandsCanExecuteChanged();
        }

        #region Command Methods
        private void InitializeCommands()
        {
            // Use AccessibleAsyncRelayCommand for validation testing - ensures final state messages are heard
            TestConnectionCommand = new AccessibleAsyncRelayCommand(
                TestConnectionExecuteAsync,
                ReportTestConnectionCommandError,
                CanExecuteTestConnection
            );
            // Import Role shares IsTesting with Test Connection, so only one of the two long
            // operations can be started at a time.
            ImportRoleCommand = new DelegateCommand(async () => await ImportRoleExecuteAsync(), () => !IsTesting && !IsSessionReadOnly);
            OkCommand = new DelegateCommand(OkExecute, CanExecuteOkApply);
            // Cancel stays available in read-only sessions and is blocked only while an operation
            // is running.
            CancelCommand = new DelegateCommand(CancelExecute, () => !IsTesting);
            // Apply adds the HasChanges requirement on top of the OK rules, so it is disabled when
            // there is nothing to save.
            ApplyCommand = new DelegateCommand(ApplyExecute, () => CanExecuteOkApply() && HasChanges);
        }
        private void LoadSettings()
        {
            // Backing fields are written directly, so loading does not count as an edit or
            // invalidate verification.
            var settings = _coreSettingsService.GetCoreSettings();
            // Set variable that don´t trigger the HasChanges
            _smsProviderName = settings.SmsProviderName;
            _useImpersonation = settings.SmsImpersonation;
            _smsLogin = settings.SmsLogin;
            _smsPassword = settings.SmsPassword;

            // Notify UI about property changes
            RaisePropertyChanged(nameof(SmsProviderName));
            RaisePropertyChanged(nameof(UseImpersonation));
            RaisePropertyChanged(nameof(SmsLogin));
            RaisePropertyChanged(nameof(SmsPassword));
            CheckIfLocalMachine();

            HasChanges = false;

            // Settings as loaded count as verified, so OK works without a new test until something
            // is edited.
            _currentSettingsVerified = true;
            _saveBlockedUntilReload = false;
            ValidateSmsProviderSettings();
        }
        private void CheckIfLocalMachine()
        {
            bool wasLocalMachine = IsLocalMachine;
            // The name is compared against the local host by the network helper.
            IsLocalMachine = NetUtil.HostnameIsLocalMachine(SmsProviderName);

            if (wasLocalMachine != IsLocalMachine)
            {
                RaisePropertyChanged(nameof(CredentialsEnabled));
            }

            // If became local machine, uncheck impersonation and clear credentials
            // Use the private backing field to avoid triggering InvalidateVerification and HasChanges in the setter
            if (!wasLocalMachine && IsLocalMachine)
            {
                _smsLogin = string.Empty;
                _smsPassword = string.Empty;
                _useImpersonation = false;
                RaisePropertyChanged(nameof(SmsLogin));
                RaisePropertyChanged(nameof(SmsPassword));
                RaisePropertyChanged(nameof(UseImpersonation));
                RaisePropertyChanged(nameof(CredentialsEnabled));
                // The wipe is a real change to the saved settings, so it is marked for save.
                HasChanges = true;
            }
            
            ValidateSmsProviderSettings();
        }

        private bool CanExecuteTestConnection()
        {
            // Block in read-only mode regardless of provider validity.
            if (IsSessionReadOnly)
            {
                return false;
            }

            // A test is allowed only when no validation errors are present. Example: an empty
            // server name produces a required error, which keeps the command disabled.
            return !IsTesting
                && !HasSmsProvValidationErrors;
        }

        /// <summary>
        /// True when the running session is in read-only mode. Lets the Test Connection,
        /// Save/Apply, OK, and Import Role commands refresh their CanExecute.
        /// </summary>
        private bool IsSessionReadOnly
        {
            get
            {
                // The field is re-checked against the guard's current instance in case none was
                // available when the constructor ran.
                var state = _uiSessionState ?? ReadOnlySessionGuard.Current;
                return state?.IsReadOnly == true;
            }
        }

        //OK and Apply
        private bool CanExecuteOkApply()
        {
            if (IsSessionReadOnly)
            {
                return false;
            }

            if (IsTesting)
            {
                return false;
            }

            if (_saveBlockedUntilReload)
            {
                return false;
            }

            // The fully empty form (no name, no impersonation, no credentials) is accepted even
            // though the name-required error is present. This lets an unconfigured provider be
            // saved or closed.
            if (string.IsNullOrWhiteSpace(SmsProviderName)
                && UseImpersonation == false
                && string.IsNullOrWhiteSpace(SmsLogin)
                && string.IsNullOrWhiteSpace(SmsPassword))
            {
                return true;
            }

            // Example: the user edits the server name, so HasChanges is true and verified is
            // false, and OK is disabled. After a successful Test Connection, verified is true and
            // OK is enabled. An untouched form (HasChanges false) is always accepted if it passes
            // validation.
            return !HasSmsProvValidationErrors
                   && (!HasChanges || _currentSettingsVerified);

        }

        private async Task TestConnectionExecuteAsync()
        {
            // The focused element is captured before IsTesting disables controls, which can move
            // focus.
            var previousFocus = System.Windows.Input.Keyboard.FocusedElement;
            try
            {
                IsTesting = true;
                // Cleared before the attempt, so a failed test leaves the settings unverified.
                _currentSettingsVerified = false;

                // Credentials are sent only for remote impersonation. Otherwise empty strings go
                // to EnsureConnection, matching what CommitChanges would store.
                string login = UseImpersonation && !IsLocalMachine ? SmsLogin : string.Empty;
                string password = UseImpersonation && !IsLocalMachine ? SmsPassword : string.Empty;

                // A failed connection is expected to throw. The flag is set to true only after
                // this call returns.
                _configMgrService.EnsureConnection(SmsProviderName, login, password);
                _currentSettingsVerified = true;
                RaiseCommandsCanExecuteChanged();
                // Three messages: a local machine, a remote server with the service account
                // (impersonation off), and a remote server as the given login.
                string successMessage = IsLocalMachine || !UseImpersonation
                    ? (IsLocalMachine ? "Successfully connected to ConfigMgr on the local machine." : $"Successfully connected to ConfigMgr at {SmsProviderName} using the service account.")
                    : $"Successfully connected to ConfigMgr at {SmsProviderName} as {SmsLogin}";

                MessageDialogService.Show(successMessage, "Successfully Connected");
            }
            catch (UnauthorizedAccessException ex)
            {
                _uiLogger?.LogException("while testing connection to ConfigMgr (authorization failed)", ex);
                MessageDialogService.ShowError($"Connection failed due to authorization error: {ex.Message}", "Connection Failed");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while testing connection to ConfigMgr", ex);
                MessageDialogService.ShowError($"Connection failed: {ex.Message}", "Connection Failed");
            }
            finally
            {
                // Reset in finally, so commands are re-enabled after both success and failure.
                IsTesting = false;
                // Disabling Test Connection can bounce focus to the window and strand keyboard users
                // on the dialog. Restore focus to the element that had it before the test began.
                // The element may have been unloaded/invisible during the operation; in that case
                // just let default window focus handle it.
                if (previousFocus is System.Windows.UIElement elementToRefocus
                    && elementToRefocus.IsVisible
                    && elementToRefocus.Focusable)
                {
                    System.Windows.Input.Keyboard.Focus(previousFocus);
                }
            }
        }

        /// <summary>
        /// Error callback handed to the async command. It reports exceptions that escape
        /// TestConnectionExecuteAsync's own handlers, using the same dialog text.
        /// </summary>
        private void ReportTestConnectionCommandError(Exception ex)
        {
            _uiLogger?.LogException("while executing the ConfigMgr connection test command", ex);
            MessageDialogService.ShowError($"Connection failed: {ex.Message}", "Connection Failed");
        }

        private async Task ImportRoleExecuteAsync()
        {
            try
            {
                // IsTesting also serves as the busy flag here. The early returns below still pass
                // through finally, which resets it.
                IsTesting = true;

                // Read XML and parse role name asynchronously
                int importResult = -1;
                string smsRoleXMLFile = string.Empty;
                string smsRoleName = string.Empty;

                // Read the XML from the Resources
                var assembly = Assembly.GetExecutingAssembly();
                // Matches the embedded role XML under any of three resource-name forms.
                // SingleOrDefault throws if more than one resource matches, and the general catch
                // then reports that as an import error.
                var roleResource = assembly.GetManifestResourceNames()
                    .SingleOrDefault(str => str.EndsWith("RallaTix-SMS Role.xml") || str.Contains("UIResources.RallaTix_SMS_Role.xml") || str.Contains("UIResources.RallaTix-SMS Role.xml"));

                if (roleResource == null)
                {
                    // Log all available resource names for debugging
                    var availableResources = string.Join(", ", assembly.GetManifestResourceNames());
                    // The full list of manifest resource names is logged to help locate the
                    // resource if it was renamed.
                    _uiLogger?.LogError($"Could not find SMS Role XML resource. Available resources: {availableResources}");
                    MessageDialogService.ShowError(
                        "Unable to find the SMS Role XML resource file.",
                        "Resource Not Found");
                    return;
                }

                using (Stream stream = assembly.GetManifestResourceStream(roleResource))
                using (StreamReader reader = new StreamReader(stream))
                {
                    smsRoleXMLFile = await reader.ReadToEndAsync();
                    // Get the role name from the XML
                    smsRoleName = AlroRex.ConfigMgr.ConfigMgrSmsProviderHelper.GetAdminRoleNameFromXML(smsRoleXMLFile);

                    if (!string.IsNullOrWhiteSpace(smsRoleName))
                    {
                        // Check if role exists
                        if (_configMgrSmsProviderHelper.TestAdminRoleExists(smsRoleName))
                        {
                            MessageDialogResult question = MessageDialogService.Show(
                                $"Security Role '{smsRoleName}' already exists. Do you want to overwrite it?",
                                "Role Exists",
                                MessageDialogButton.YesNo);

                            if (question == MessageDialogResult.Yes)
                            {
                                // Run import
                                importResult = _configMgrSmsProviderHelper.ImportAdminRole(smsRoleXMLFile, true);
                            }
                            else
                            {
                                // Returning here skips the result dialogs, and finally still
                                // clears IsTesting.
                                return; // User cancelled, skip the rest of the method
                            }
                        }
                        else
                        {
                            // Run import without overwrite
                            importResult = _configMgrSmsProviderHelper.ImportAdminRole(smsRoleXMLFile, false);
                        }
                    }
                    else
                    {
                        MessageDialogService.ShowError(
                            "Unable to extract role name from the XML file.",
                            "Role Name Parse Error");
                        return;
                    }
                }

                // Display appropriate messages based on the result
                if (importResult == 0)
                {
                    MessageDialogService.Show(
                        $"Security Role '{smsRoleName}' has been successfully imported.",
                        "Role Imported");
                }
                else
                {
                    MessageDialogService.ShowError(
                        "An error occurred while importing the security role.",
                        "Role Import Error");
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                _uiLogger?.LogException("while importing security role (authorization failed)", ex);
                MessageDialogService.ShowError(
                    $"Role import failed due to authorization error: {ex.Message}",
                    "Connection Failed");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while importing security role", ex);
                MessageDialogService.ShowError($"Role import failed: {ex.Message}", "Role Import Error");
            }
            finally
            {
                IsTesting = false;
            }
        }

        /// <summary>
        /// Called by every setter that changes what would be tested. The command refresh lets
        /// OK/Apply disable at once.
        /// </summary>
        private void InvalidateVerification()
        {
            _currentSettingsVerified = false;
            RaiseCommandsCanExecuteChanged();
        }

        private bool SaveIfNeeded()
        {
            // The checks run in order: a conflict block refuses, an unchanged form succeeds
            // without saving so OK can close, read-only sessions are blocked with a message, and
            // only then is the commit attempted.
            if (_saveBlockedUntilReload)
            {
                return false;
            }

            if (!HasChanges)
            {
                return true;
            }
            if (ReadOnlySessionGuard.BlockIfReadOnly(MessageDialogService, "save SMS Provider connection settings"))
            {
                return false;
            }

            if (CommitChanges())
            {
                // Sent only after a successful write, so listeners reload the core settings.
                _eventAggregator.Publish(new CoreSettingsUpdatedEvent());
                return true;
            }
            return false;
        }

        private bool CommitChanges()
        {
            // The service's settings object is edited directly, so the previous values are
            // captured first for rollback.
            var settings = _coreSettingsService.GetCoreSettings();

            var previousProvName = settings.SmsProviderName;
            var previousLogin = settings.SmsLogin;
            var previousPassword = settings.SmsPassword;
            var previousImpersonation = settings.SmsImpersonation;

            settings.SmsProviderName = SmsProviderName;

            // Local machine wins over the impersonation flag. Credentials are stored only for
            // remote impersonation, and every other case stores empty credentials and no
            // impersonation.
            if (IsLocalMachine)
            {
                settings.SmsLogin = string.Empty;
                settings.SmsPassword = string.Empty;
                settings.SmsImpersonation = false;
            }
            else if (UseImpersonation)
            {
                settings.SmsLogin = SmsLogin;
                settings.SmsPassword = SmsPassword;
                settings.SmsImpersonation = true;
            }
            else
            {
                settings.SmsLogin = string.Empty;
                settings.SmsPassword = string.Empty;
                settings.SmsImpersonation = false;
            }

            var saveResult = _coreSettingsService.SaveCoreSettings(settings);
            
            // The result object is used as a boolean, and a failed save then goes through the
            // rollback path.
            if (!saveResult)
            {
                // Restore the previous values so OK/Apply cannot retry from a half-applied settings object.
                settings.SmsProviderName = previousProvName;
                settings.SmsLogin = previousLogin;
                settings.SmsPassword = previousPassword;
                settings.SmsImpersonation = previousImpersonation;

                // When no result is available, a fixed message is logged instead.
                _uiLogger?.LogError(saveResult?.ToLogString() ?? "SMS Provider settings save failed and no result was returned by the settings service.");

                // Only a Conflict failure (settings changed elsewhere) blocks further saves. Other failures leave OK and
                // Apply available for another attempt.
                if (saveResult?.FailureKind == SettingsSaveFailureKind.Conflict)
                {
                    // Stays set until LoadSettings runs, for example through Cancel, so stale
                    // edits cannot overwrite settings changed elsewhere.
                    _saveBlockedUntilReload = true;
                    RaiseCommandsCanExecuteChanged();
                }

                // The service's user message is shown when it has one. Otherwise a generic prompt
                // pointing to the log is shown.
                MessageDialogService.ShowError(
                    string.IsNullOrWhiteSpace(saveResult?.UserMessage)
                        ? "Settings could not be saved. Please check the log for details."
                        : saveResult.UserMessage,
                    "Save Failed");
                
                return false;
            }
            HasChanges = false;

            // Any successful save path (including Apply) must make the currently saved credentials
            // eligible for OK commit.
            _currentSettingsVerified = true;
            return true;
        }
        private void OkExecute()
        {
            if (SaveIfNeeded())
            {
                // The dialog closes with true only when the save succeeded or nothing needed
                // saving. A failed save keeps the dialog open.
                DialogResult = true;
            }
        }

        private void CancelExecute()
        {
            // Discard unsaved edits by reloading the saved settings.
            LoadSettings();
            DialogResult = false;
        }

        private void ApplyExecute()
        {
            // The result is ignored. Failures are already reported by CommitChanges or the
            // read-only guard, and the dialog stays open either way.
            SaveIfNeeded();
        }
        #endregion

        #region Helper Methods
        /// <summary>
        /// The casts require the concrete types created in InitializeCommands. Changing a command's
        /// type there would make this throw InvalidCastException.
        /// </summary>
        private void RaiseCommandsCanExecuteChanged()
        {
            ((AccessibleAsyncRelayCommand)TestConnectionCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ImportRoleCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)CancelCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ApplyCommand).RaiseCanExecuteChanged();
        }
        #endregion
        private void OnReadOnlyChanged(object sender, bool isReadOnly)
        {
            // The event argument is not needed, because every CanExecute reads IsSessionReadOnly
            // again.
            RaiseCommandsCanExecuteChanged();
        }

        /// <summary>
        /// Disposes the ViewModel and releases resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Unsubscribes from the same session instance chosen in the constructor, so a
                // long-lived session service does not keep this view model alive.
                if (_uiSessionState != null)
                {
                    _uiSessionState.ReadOnlyChanged -= OnReadOnlyChanged;
                }
                _validationErrors.CollectionChanged -= OnValidationErrorsChanged;
            }

            base.Dispose(disposing);
        }
    }
}
