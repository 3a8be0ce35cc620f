using AlroRex.Events;
using PelbeFen;
using TordeNia.Licensing;
using CalteVan.ViewModel.Migration;
using CalteVan.ViewModel.SaaS;
using System.Windows;
using FeatureLevel = PelbeFen.Enums.FeatureLevel;

namespace CalteVan.ViewModel.Settings.Tabs
{
    public class CloudViewModel : ViewModelBase
    {
        public CloudViewModel(ManageConnectionViewModel manageConnectionViewModel, MigrationViewModel migrationViewModel, bool isMspLicense, IEventAggregator eventAggregator) : base(null)
        {
            ManageConnectionViewModel = manageConnectionViewModel;
            MigrationViewModel = migrationViewModel;
            EventAggregator = eventAggregator;

            // Set the initial value while the license is already available, then keep it current.
            IsMigrationVisible = !isMspLicense;

            this.SubscribeToEvent<LicenseRetrievalCompleted>(OnLicenseChanged);
        }

        public ManageConnectionViewModel ManageConnectionViewModel { get; }
        public MigrationViewModel MigrationViewModel { get; }

        private bool _isMigrationVisible;

        /// <summary>
        /// Gets or sets whether the Migration section is visible.
        /// The section is hidden for MSP licences.
        /// </summary>
        public bool IsMigrationVisible
        {
            get => _isMigrationVisible;
            set => this.SetProperty(ref _isMigrationVisible, value);
        }

        /// <summary>
        /// Updates <see cref="IsMigrationVisible"/> when a new license is retrieved.
        /// </summary>
        private void OnLicenseChanged(LicenseRetrievalCompleted e)
        {
            // An event without a licence leaves the current visibility as it is.
            if (e?.License is null)
                return;

            // Only these two subscription levels count as managed-service licences and hide
            // Migration.
            bool isMspLicense = e.License.SubscriptionLevel == FeatureLevel.MSP
                || e.License.SubscriptionLevel == FeatureLevel.MSP_Plus;

            // Event handlers are not guaranteed to arrive on the UI thread.
            if (Application.Current?.Dispatcher.CheckAccess() == false)
            {
                Application.Current.Dispatcher.Invoke(() => IsMigrationVisible = !isMspLicense);
            }
            else
            {
                IsMigrationVisible = !isMspLicense;
            }
        }
    }
}
