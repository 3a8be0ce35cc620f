using System.Collections.Generic;
using VelbeMex.Wrapper;

namespace CyteTo.Wrapper
{
    /// <summary>
    /// Wraps CoreSettings for the Intune scan dialog: the app registration it signs in with, the enrolment
    /// thresholds and the Win32 auto-enrol options. Property names must match CoreSettings members exactly for the
    /// reflection lookup in ModelWrapper and in the dialog's option lists.
    /// </summary>
    public class IntuneScanSettingWrapper : ModelWrapper<AlroRex.Settings.CoreSettings>
    {
        public IntuneScanSettingWrapper(AlroRex.Settings.CoreSettings model) : base(model)
        {
        }

        public string IntuneApplicationId { get => GetValue<string>(); set => SetValue(value); }
        public string IntuneApplicationSecret { get => GetValue<string>(); set => SetValue(value); }
        public string IntuneAuthenticationUrl { get => GetValue<string>(); set => SetValue(value); }
        public string IntuneAuthority { get => GetValue<string>(); set => SetValue(value); }
        public string IntuneBaseUrl { get => GetValue<string>(); set => SetValue(value); }
        public int AutoEnrollWin32Threshold { get => GetValue<int>(); set => SetValue(value); }
        public int AutoEnrollUpdatesWin32Threshold { get => GetValue<int>(); set => SetValue(value); }
        public bool AutoEnrollCreateLogWin32ForApplications { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollDeleteShortcutsWin32ForApplications { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollDisableUpdaterWin32ForApplications { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollKillProcessWin32ForApplications { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollSkipInstallWin32ForApplications { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollCreateLogWin32ForUpdates { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollDeleteShortcutsWin32ForUpdates { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollDisableUpdaterWin32ForUpdates { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollKillProcessWin32ForUpdates { get => GetValue<bool>(); set => SetValue(value); }
        public bool AutoEnrollSkipInstallWin32ForUpdates { get => GetValue<bool>(); set => SetValue(value); }

        /// <summary>
        /// Both thresholds must be at least 1, as the dialog's down buttons keep them.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(AutoEnrollWin32Threshold):
                    if (AutoEnrollWin32Threshold <= 0)
                        yield return "Please specify a number greater than 0";
                    break;
                case nameof(AutoEnrollUpdatesWin32Threshold):
                    if (AutoEnrollUpdatesWin32Threshold <= 0)
                        yield return "Please specify a number greater than 0";
                    break;
            }
        }
    }
}
