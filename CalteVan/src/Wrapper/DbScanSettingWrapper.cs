using System.Collections.Generic;
using AlroRex.Settings;
using static PelbeFen.Enums;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// The ConfigMgr database scan settings (server, database, sign-in, device collection) and the
    /// auto-enrolment thresholds of a scan tab, over a copy of the core settings.
    /// </summary>
    public class DbScanSettingWrapper : ModelWrapper<CoreSettings>
    {
        public DbScanSettingWrapper(CoreSettings model) : base(model)
        {
        }

        public bool AutoEnrollApplicationsBasedOnSCCM
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int AutoEnrollApplicationsThreshold
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool AutoEnrollUnderThresholdAsMetadataOnly
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool AutoEnrollUpdatesBasedOnSCCM
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int AutoEnrollUpdatesThreshold
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public string DeviceCollection
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        /// <summary>Changing the sign-in method revalidates the SQL user name and password.</summary>
        public ScanSccmAuthMethod ScanSccmConnectionMethod
        {
            get => GetValue<ScanSccmAuthMethod>();
            set
            {
                SetValue(value);
                Revalidate(nameof(ScanSccmUsername));
                Revalidate(nameof(ScanSccmPassword));
                RaisePropertyChanged(nameof(AuthConfigured));
            }
        }

        public string ScanSccmServerName
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RaisePropertyChanged(nameof(AuthConfigured));
            }
        }

        public string ScanSccmDatabaseName
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RaisePropertyChanged(nameof(AuthConfigured));
            }
        }

        public string ScanSccmUsername
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RaisePropertyChanged(nameof(AuthConfigured));
            }
        }

        public string ScanSccmPassword
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                RaisePropertyChanged(nameof(AuthConfigured));
            }
        }

        /// <summary>
        /// The database can be reached with these settings: a server and a database, and for a SQL
        /// sign-in its user name and password.
        /// </summary>
        public bool AuthConfigured =>
            !string.IsNullOrWhiteSpace(ScanSccmServerName)
            && !string.IsNullOrWhiteSpace(ScanSccmDatabaseName)
            && (ScanSccmConnectionMethod != ScanSccmAuthMethod.SqlUser
                || (!string.IsNullOrWhiteSpace(ScanSccmUsername) && !string.IsNullOrWhiteSpace(ScanSccmPassword)));

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(AutoEnrollUpdatesThreshold):
                    if (AutoEnrollUpdatesThreshold <= 0)
                        yield return "Please specify a number greater than 0";
                    break;
                case nameof(AutoEnrollApplicationsThreshold):
                    if (AutoEnrollApplicationsThreshold <= 0)
                        yield return "Please specify a number greater than 0";
                    break;
                case nameof(ScanSccmServerName):
                    if (string.IsNullOrWhiteSpace(ScanSccmServerName))
                        yield return "Please provide the name of the ConfigMgr DB server.";
                    break;
                case nameof(ScanSccmDatabaseName):
                    if (string.IsNullOrWhiteSpace(ScanSccmDatabaseName))
                        yield return "Please provide the name of the ConfigMgr DB. Typically in the format CM_<SiteCode> such as CM_TST";
                    break;
                case nameof(ScanSccmUsername):
                    if (ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser && string.IsNullOrWhiteSpace(ScanSccmUsername))
                        yield return "Please provide a SQL username";
                    break;
                case nameof(ScanSccmPassword):
                    if (ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser && string.IsNullOrWhiteSpace(ScanSccmPassword))
                        yield return "Please provide a SQL password";
                    break;
            }
        }
    }
}
