/*
 * Binds the core settings model for ConfigMgr database scanning: auto-enroll flags and thresholds
 * for applications and updates, plus the server, database, authentication method and credentials
 * used to connect. Every property passes through to the model property of the same name.
 * ValidateProperty adds per-field rules that the ModelWrapper base runs after each set, following
 * the data-annotation checks. The connection-method rule re-runs the username and password rules,
 * so their errors follow the chosen authentication method.
 */
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace VelbeMex.Wrapper
{
    public class DbScanSettingWrapper : ModelWrapper<AlroRex.Settings.CoreSettings>
    {
        #region Public Properties

        public bool AutoEnrollAddProcessForApplications
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollApplicationsBasedOnSCCM
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public int AutoEnrollApplicationsThreshold
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollCreateLogForApplications
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollCreateLogForUpdates
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollDeleteShortcutsForApplications
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollDeleteShortcutsForUpdates
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollDisableUpdaterForApplications
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollDisableUpdaterForUpdates
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollKillProcessForApplications
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollKillProcessForUpdates
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollSkipInstallForApplications
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollSkipInstallForUpdates
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollUnderThresholdAsMetadataOnly
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool AutoEnrollUpdatesBasedOnSCCM
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public int AutoEnrollUpdatesThreshold
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public string DeviceCollection
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        
        /// <summary>
        /// Changing this value triggers the credential recheck in ValidateProperty.
        /// </summary>
        public ScanSccmAuthMethod ScanSccmConnectionMethod
        {
            get { return GetValue<ScanSccmAuthMethod>(); }
            set { SetValue(value); }
        }

        public string ScanSccmDatabaseName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ScanSccmPassword
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ScanSccmServerName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        
        public string ScanSccmUsername
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }      

        #endregion Public Properties

        #region Constructor

        public DbScanSettingWrapper(AlroRex.Settings.CoreSettings model) : base(model)
        {

        }

        #endregion Constructor

        #region ValidateProperty
        /// <summary>
        /// An iterator, so its body runs only when the base enumerates it right after a set. Each
        /// case yields zero or one message for the property just changed, and any name not listed
        /// yields nothing.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(AutoEnrollUpdatesThreshold):
                    // Zero and negatives are refused: 0 yields the message and 1 yields none. No
                    // upper limit is checked, and the applications threshold follows the same
                    // rule.
                    if (AutoEnrollUpdatesThreshold <= 0)
                    {
                        yield return "Please specify a number greater than 0";
                    }
                    break;

                case nameof(AutoEnrollApplicationsThreshold):
                    if (AutoEnrollApplicationsThreshold <= 0)
                    {
                        yield return "Please specify a number greater than 0";
                    }
                    break;
                
                case nameof(ScanSccmServerName):                    
                    // Null, empty and whitespace-only values such as " " are all refused; the
                    // database name below follows the same rule.
                    if (string.IsNullOrWhiteSpace(ScanSccmServerName))
                    {
                        yield return "Please provide the name of the ConfigMgr DB server.";
                    }
                    break;

                case nameof(ScanSccmDatabaseName):                    
                    if (string.IsNullOrWhiteSpace(ScanSccmDatabaseName))
                    {
                        yield return "Please provide the name of the ConfigMgr DB. Typically in the format CM_<SiteCode> such as CM_TST";
                    }
                    break;

                case nameof(ScanSccmConnectionMethod):                    
                    // Assigning each credential to itself goes through SetValue, which revalidates
                    // it against the new method. Switching to SqlUser with an empty username adds
                    // "Please provide a SQL username", while switching away removes it because
                    // validation starts by clearing old errors. It also raises change
                    // notifications for both fields and writes their current values back to the
                    // model.
                    ScanSccmUsername = ScanSccmUsername;
                    ScanSccmPassword = ScanSccmPassword;
                    break;

                case nameof(ScanSccmUsername):
                    // Credentials are required only for SQL user authentication; with any other
                    // method an empty username yields no error.
                    if (ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser)
                    {
                        if (string.IsNullOrWhiteSpace(ScanSccmUsername))
                        {
                            yield return "Please provide a SQL username";
                        }
                    }                    
                    break;

                case nameof(ScanSccmPassword):                    
                    // Same rule as the username: an empty password is an error only under SqlUser.
                    if (ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser)
                    {
                        if (string.IsNullOrWhiteSpace(ScanSccmPassword))
                        {
                            yield return "Please provide a SQL password";
                        }
                    }
                    break;

            }
        }
        #endregion ValidateProperty
    }
}
