/*
 * Wraps CoreSettings for binding, exposing update display, SQL credential and cleanup options as
 * change-notifying properties. The setters of the options that other rules depend on re-run those
 * rules through RevalidateProperty. ValidateProperty requires the SQL login and password only when
 * updates are shown without the system account, and it requires automatic cleanup before only
 * VELVEREN updates may be deleted. IsProperlyConfigured repeats the SQL part of these rules as a
 * single yes or no.
 */
using AlroRex.Settings;
using CalteVan.UIResources;
using System.Collections.Generic;

namespace CalteVan.Wrapper.Wsus
{
    public class WsusOptionsWrapper : ModelWrapper<CoreSettings>
    {
        public WsusOptionsWrapper(CoreSettings model) : base(model)
        {
        }

        public bool ShowUpdates
        {
            get => GetValue<bool>(nameof(ShowUpdates));
            set
            {
                SetValue(value, nameof(ShowUpdates));
                // Both SQL rules read ShowUpdates, so their errors are refreshed here;
                // ValidateProperty has no rule for UseSystemAccount, so that call only clears its
                // errors.
                RevalidateProperty(nameof(UseSystemAccount));
                RevalidateProperty(nameof(SqlLogin));
                RevalidateProperty(nameof(SqlPassword));
            }
        }

        public bool UseSystemAccount
        {
            get => GetValue<bool>(nameof(UseSystemAccount));
            set
            {
                SetValue(value, nameof(UseSystemAccount));
                if (value)
                {
                    // Switching to the system account discards any typed credentials, and the
                    // revalidation below then finds nothing to report, which clears their errors.
                    SqlLogin = string.Empty;
                    SqlPassword = string.Empty;
                }
                RevalidateProperty(nameof(SqlLogin));
                RevalidateProperty(nameof(SqlPassword));
            }
        }

        public string SqlLogin
        {
            // A null stored value reads as empty, so validation and callers get an empty string
            // instead of null.
            get => GetValue<string>(nameof(SqlLogin)) ?? string.Empty;
            set => SetValue(value, nameof(SqlLogin));
        }

        public string SqlPassword
        {
            get => GetValue<string>(nameof(SqlPassword)) ?? string.Empty;
            set => SetValue(value, nameof(SqlPassword));
        }

        public bool EnableAutomaticCleanup
        {
            get => GetValue<bool>(nameof(EnableAutomaticCleanup));
            set
            {
                SetValue(value, nameof(EnableAutomaticCleanup));
                // That rule reads EnableAutomaticCleanup, so turning cleanup off while the option
                // is set adds its error at once.
                RevalidateProperty(nameof(DeleteOnlyVELVERENUpdates));
            }
        }

        public bool DeleteOnlyVELVERENUpdates
        {
            get => GetValue<bool>(nameof(DeleteOnlyVELVERENUpdates));
            set => SetValue(value, nameof(DeleteOnlyVELVERENUpdates));
        }

        public bool DeleteUnneededUpdateFiles
        {
            get => GetValue<bool>(nameof(DeleteUnneededUpdateFiles));
            set => SetValue(value, nameof(DeleteUnneededUpdateFiles));
        }

        public bool DoNotAppendRepublishedUpdates
        {
            // The setting is stored inverted: a stored RepublishedUpdatesAppendDatetime of true
            // reads here as false, and setting this property to true stores false.
            get => !GetValue<bool>("RepublishedUpdatesAppendDatetime");
            set => SetValue(!value, "RepublishedUpdatesAppendDatetime");
        }

        public int WsusPublishingConcurrency
        {
            get => GetValue<int>(nameof(WsusPublishingConcurrency));
            set => SetValue(value, nameof(WsusPublishingConcurrency));
        }

        private void RevalidateProperty(string propertyName)
        {
            // Errors are cleared first so that a rule which now passes leaves none behind.
            ClearErrors(propertyName);
            var errors = ValidateProperty(propertyName);
            if (errors != null)
            {
                foreach (var error in errors)
                {
                    AddError(propertyName, error);
                }
            }
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(SqlLogin):
                    // For example, ShowUpdates true, UseSystemAccount false and a login of "  "
                    // yields this message.
                    if (!UseSystemAccount && ShowUpdates && string.IsNullOrWhiteSpace(SqlLogin))
                    {
                        yield return "SQL Login is required when not using system account.";
                    }
                    break;

                case nameof(SqlPassword):
                    if (!UseSystemAccount && ShowUpdates && string.IsNullOrWhiteSpace(SqlPassword))
                    {
                        yield return "SQL Password is required when not using system account.";
                    }
                    break;

                case nameof(DeleteOnlyVELVERENUpdates):
                    if (DeleteOnlyVELVERENUpdates && !EnableAutomaticCleanup)
                    {
                        yield return "Automatic cleanup must be enabled to delete only VELVEREN updates.";
                    }
                    break;
            }
        }

        /// <summary>
        /// The cleanup rule is not consulted here; only the SQL credentials decide the result.
        /// </summary>
        public bool IsProperlyConfigured()
        {
            if (!ShowUpdates)
            {
                return true;
            }

            if (UseSystemAccount)
            {
                return true;
            }

            // Both values must be non-blank, so a login with an empty password returns false.
            return !string.IsNullOrWhiteSpace(SqlLogin) && !string.IsNullOrWhiteSpace(SqlPassword);
        }
    }
}
