using System.Collections.Generic;
using TordeNia.Intune;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// A tenant's auto-enrolment settings on the Intune scan tab: enrol the applications or updates
    /// found on at least the threshold number of devices.
    /// </summary>
    public class IntuneScanSettingWrapper : ModelWrapper<Tenant>
    {
        public IntuneScanSettingWrapper(Tenant model) : base(model)
        {
        }

        public bool AutoEnrollApplicationsBasedOnScan
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int ApplicationThresholdBasedOnScan
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool AutoEnrollUpdatesBasedOnScan
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int UpdateThresholdBasedOnScan
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(ApplicationThresholdBasedOnScan):
                    if (ApplicationThresholdBasedOnScan <= 0)
                        yield return "Please specify a number greater than 0";
                    break;
                case nameof(UpdateThresholdBasedOnScan):
                    if (UpdateThresholdBasedOnScan <= 0)
                        yield return "Please specify a number greater than 0";
                    break;
            }
        }
    }
}
