/*
 * Shows a tenant's device app instances in a dialog and exports them to CSV. LoadAsync fills the
 * DeviceAppInstances collection, either from prepopulated data or by querying the Intune client
 * for detected apps that match the managed-app filters. Each instance is wrapped before it is
 * shown. Once loading finishes, the export command's enabled state and the computed CrumbIsURI
 * flag are refreshed. The CSV export writes what the default collection view currently yields.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;
using Microsoft.Win32;
using TelleNo.Helpers;
using AlroRex.ConfigApi.Client.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using CalteVan.UIResources;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel
{
    internal class IntuneManagedDeviceViewModel : ViewModelBase, IManagedDeviceViewModel
    {
        private readonly List<ManagedApp> _managedApps;
        private readonly List<DeviceAppInstance> _prepopulatedData;
        private readonly bool _reload;
        private readonly IIntuneClient _intuneClient;
        private readonly ICollectionView _DeviceAppInstancesView;
        private readonly Guid _tenantId;

        public IntuneManagedDeviceViewModel(Guid tenantId, string target, IIntuneClient intuneClient, List<ManagedApp> managedApps = null,
            List<DeviceAppInstance> prepopulatedData = null, bool reload = false
            )
        {
            _tenantId = tenantId;
            Target = target;
            // A missing client fails at construction rather than later inside LoadAsync.
            _intuneClient = intuneClient ?? throw new ArgumentNullException(nameof(intuneClient));
            _managedApps = managedApps;
            _prepopulatedData = prepopulatedData;
            _reload = reload;
            // The CSV export enumerates this view, so it writes rows in any order or filter the
            // view applies.
            this._DeviceAppInstancesView = CollectionViewSource.GetDefaultView(this.DeviceAppInstances);
            ExportCsvCommand = new DelegateCommand(
                OnExportCsvExecute,
                () => DeviceAppInstances.Any()
            );

            // One app can show up as several rows, one per discovered version.
            InfoNotes.Add("Entries may appear multiple times if multiple versions of the application have been discovered. This is an artifact of the Intune report.");
            InfoNotes.Add("Data matching accuracy is subject to the limitations of the dataset provided by Intune.");
        }

        /// <summary>
        /// Initialized before the constructor body runs, so the default view taken in the
        /// constructor already wraps this collection.
        /// </summary>
        public ObservableCollection<DeviceAppInstanceWrapper> DeviceAppInstances { get; } = new ObservableCollection<DeviceAppInstanceWrapper>();

        /// <summary>
        /// True if any crumb is an absolute URI.
        /// </summary>
        public bool CrumbIsURI => DeviceAppInstances.Any(da => Uri.IsWellFormedUriString(da.DiscoveryCrumb, UriKind.Absolute));
        public ICommand ExportCsvCommand { get; }

        public ObservableCollection<string> InfoNotes { get; } = new ObservableCollection<string>();

        public override string FeatureUsageKey => "IntuneManagedDevice";

        /// <summary>
        /// Hides the base command, and each read builds a new command instance.
        /// </summary>
        public new ICommand OkCommand => new DelegateCommand(() => DialogResult = true);

        public string Target { get; set; }

        private void OnExportCsvExecute()
        {
            // The timestamp includes seconds, so repeated exports usually get distinct default
            // names.
            var timestamp = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss");
            var defaultFileName = "RallaTix-DeviceDeviceAppInstances-" + timestamp + ".csv";

            // FilterIndex is 1-based, so 2 preselects the CSV entry.
            var dialog = new SaveFileDialog
            {
                Filter = "All Files|*.*|CSV Files|*.csv",
                FilterIndex = 2,
                FileName = defaultFileName
            };

            // ShowDialog returns a nullable bool, so cancelling or closing the dialog writes
            // nothing.
            if (dialog.ShowDialog() == true)
            {
                // ToList takes a snapshot of the rows in the view's current order and filter.
                var exportFilter = _DeviceAppInstancesView.Cast<DeviceAppInstanceWrapper>().ToList();

                CsvHelper.ExportToCsv(exportFilter, dialog.FileName);
            }
        }

        public override async Task LoadAsync()
        {
            // Without prepopulated data, the devices of the tenant's detected apps that the filters
            // match are shown; with neither, the dialog tells the user and closes itself.
            var data = _prepopulatedData;
            // Prepopulated data wins even when filters are given, and an empty prepopulated list
            // still counts as data. In that case the dialog opens empty instead of showing the
            // message.
            if (data == null && _managedApps != null)
            {
                data = new List<DeviceAppInstance>();
                // The reload flag is passed negated.
                foreach (var detected in await _intuneClient.GetDetectedApps(_tenantId, !_reload))
                {
                    // Any non-empty match result counts as managed.
                    if (ManagedApp.TestIsManagedApp(_managedApps, detected.ApplicationName, null).Any())
                    {
                        // Instances are fetched one detected app at a time, so calls grow with the
                        // number of matching apps.
                        data.AddRange(await _intuneClient.GetCachedDeviceInstancesAsync(_tenantId, detected.ApplicationName));
                    }
                }
            }

            // This is reached only when both prepopulated data and filters were absent.
            if (data == null)
            {
                MessageDialogService.Show("No data available to display.", "No device data found.", MessageDialogButton.OK);
                this.DialogResult = false;
                return;
            }

            LoadPrepopulatedData(data);
        }

        /// <summary>
        /// Items are added one by one, so each addition raises its own collection change.
        /// </summary>
        private void LoadPrepopulatedData(List<DeviceAppInstance> data)
        {
            foreach (var d in data)
            {
                DeviceAppInstances.Add(new DeviceAppInstanceWrapper(d));
            }

            ((DelegateCommand)ExportCsvCommand).RaiseCanExecuteChanged();
            // CrumbIsURI is computed on read, so bindings only update when it is raised manually
            // here.
            RaisePropertyChanged(nameof(CrumbIsURI));
        }
    }
}
