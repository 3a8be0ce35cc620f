/*
 * Backs a dialog for editing an application's user experience settings: installation behavior,
 * logon requirement, visibility, restart behavior, user interaction and run time limits, each with
 * an inherit flag. The constructor derives two flags from the supported installation behavior,
 * uses them to override some incoming values, wraps the result in a UserExperienceWrapper and
 * wires the commands. The count commands change integer settings by property name through
 * reflection. Reset restores fixed defaults that also depend on the flags. OK is enabled only
 * while the wrapper reports no validation errors, which a PropertyChanged handler keeps up to
 * date.
 */
using evlaDex.Shared.Enums;
using CalteVan.Wrapper;
using UserExperienceWrapper = VelbeMex.Wrapper.UserExperienceWrapper;
using System.Reflection;
using System.Windows.Input;
using CalteVan.UIResources;
using PelbeFen;

namespace CalteVan.ViewModel
{
    public class UserExperienceViewModel : ViewModelBase
    {
        /// <summary>
        /// True only when the supported behavior is System. At construction it forces System
        /// installation, OnlyLoggedOn and allowed user interaction; on reset it forces System
        /// installation.
        /// </summary>
        private bool _enforceUserInstall;
        /// <summary>
        /// True only when any installation behavior is supported; it controls whether the
        /// installation behavior stays editable.
        /// </summary>
        private bool _supportsUserInstallation;

        public override string FeatureUsageKey => "ConfigMgrAppUserExperience";

        public UserExperienceViewModel(ScriptRunnerEnums.InstallationBehavior installationBehavior,
            ScriptRunnerEnums.InstallationBehavior supportedInstallationBehavior, Enums.LogonRequirement logonRequirement, Enums.ProgramVisibility programVisibility,
            Enums.RestartBehavior restartBehavior, bool allowUserInteraction, int maxRunTime, int estimatedRuntime, bool canDefineAvailableSettings,
            bool inheritInstallationBehavior, bool inheritLogonRequirement, bool inheritProgramVisibility, bool inheritUserInteraction, bool inheritMaxRuntime,
            bool inheritEstimatedRuntime, bool inheritRestartBehavior)
            : base(null)
        {
            // Maps the supported behavior to the two flags: System gives true/false, User gives
            // false/false, and Any gives false/true. A value not listed leaves both flags at their
            // default of false.
            switch (supportedInstallationBehavior)
            {
                case ScriptRunnerEnums.InstallationBehavior.System:
                    _enforceUserInstall = true;
                    _supportsUserInstallation = false;

                    break;
                case ScriptRunnerEnums.InstallationBehavior.User:
                    _enforceUserInstall = false;
                    _supportsUserInstallation = false;
                    break;
                case ScriptRunnerEnums.InstallationBehavior.Any:
                    _enforceUserInstall = false;
                    _supportsUserInstallation = true;
                    break;
            }
            // Example: with supported behavior System, an incoming User behavior becomes System,
            // the logon requirement becomes OnlyLoggedOn, user interaction is allowed, and the
            // behavior cannot be edited; with Any, the incoming values pass through unchanged and
            // the behavior is editable.
            var configMgrUserExperience = new TordeNia.ConfigMgr.UserExperience
            {
                InstallationBehavior = _enforceUserInstall ? ScriptRunnerEnums.InstallationBehavior.System : installationBehavior,
                CanEditInstallationBehavior = _supportsUserInstallation && !_enforceUserInstall,
                LogonRequirement = _enforceUserInstall ? Enums.LogonRequirement.OnlyLoggedOn : logonRequirement,
                ProgramVisibility = programVisibility,
                RestartBehavior = restartBehavior,
                AllowUserInteraction = _enforceUserInstall ? true : allowUserInteraction,
                MaxRuntime = maxRunTime,
                EstimatedRuntime = estimatedRuntime,
                CanDefineAvailableSettings = canDefineAvailableSettings,
                InheritInstallationBehavior = inheritInstallationBehavior,
                InheritLogonRequirement = inheritLogonRequirement,
                InheritProgramVisibility = inheritProgramVisibility,
                InheritAllowUserInteraction = inheritUserInteraction,
                InheritMaxRuntime = inheritMaxRuntime,
                InheritEstimatedRuntime = inheritEstimatedRuntime,
                InheritRestartBehavior = inheritRestartBehavior
            };
            UserExperience = new UserExperienceWrapper(configMgrUserExperience);
            // Subscribed so OkCommand can be re-evaluated whenever the wrapper's error state
            // changes.
            UserExperience.PropertyChanged += UserExperience_PropertyChanged;
            // Both count commands receive a property name from the view as their parameter.
            CountUpCommand = new DelegateCommand<string>(CountUpExecute);
            CountDownCommand = new DelegateCommand<string>(CountDownExecute);
            // OK stays disabled while the wrapper has validation errors; the handler at the end of
            // the class raises CanExecuteChanged when HasErrors changes.
            OkCommand = new DelegateCommand(() => DialogResult = true, () => !UserExperience.HasErrors);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
            ResetCommand = new DelegateCommand(OnResetCommand);
        }

        public ICommand CancelCommand { get; }
        public ICommand CountDownCommand { get; }
        public ICommand CountUpCommand { get; }
        public ICommand OkCommand { get; private set; }
        public ICommand ResetCommand { get; private set; }
        public UserExperienceWrapper UserExperience { get; }

        private void CountDownExecute(string toDecrement)
        {
            // The property is looked up by name on the wrapper's runtime type, and only int
            // properties are changed; others are ignored. Example: "MaxRuntime" at 120 becomes
            // 119.
            PropertyInfo prop = UserExperience.GetType().GetProperty(toDecrement);

            if (prop.PropertyType == typeof(int))
            {
                int value = (int)UserExperience.GetType().GetProperty(toDecrement).GetValue(UserExperience);
                UserExperience.GetType().GetProperty(toDecrement).SetValue(UserExperience, value - 1);
            }
        }

        private void CountUpExecute(string toIncrement)
        {
            // Works like CountDownExecute but adds one: "EstimatedRuntime" at 5 becomes 6.
            PropertyInfo prop = UserExperience.GetType().GetProperty(toIncrement);

            if (prop.PropertyType == typeof(int))
            {
                int value = (int)UserExperience.GetType().GetProperty(toIncrement).GetValue(UserExperience);
                UserExperience.GetType().GetProperty(toIncrement).SetValue(UserExperience, value + 1);
            }
        }

        /// <summary>
        /// Visibility, restart behavior and both run times are reset in every case; only the
        /// installation, logon and interaction defaults depend on _enforceUserInstall.
        /// </summary>
        private void OnResetCommand()
        {
            // In the system-only case, the logon requirement and user interaction are left as they
            // are.
            if (_enforceUserInstall)
            {
                UserExperience.InstallationBehavior = ScriptRunnerEnums.InstallationBehavior.System;
            }
            else
            {
                UserExperience.InstallationBehavior = ScriptRunnerEnums.InstallationBehavior.User;
                UserExperience.LogonRequirement = Enums.LogonRequirement.LoggedOnOrOff;
                UserExperience.AllowUserInteraction = false;
            }
            UserExperience.ProgramVisibility = Enums.ProgramVisibility.Normal;
            UserExperience.RestartBehavior = Enums.RestartBehavior.BasedOnExitCode;
            UserExperience.MaxRuntime = 120;
            UserExperience.EstimatedRuntime = 5;
        }

        private void UserExperience_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only HasErrors changes matter here; other property changes leave the OK command's
            // state untouched.
            if (e.PropertyName == nameof(UserExperience.HasErrors))
            {
                (OkCommand as DelegateCommand).RaiseCanExecuteChanged();
            }
        }
    }
}
