/*
 * Shows the applications discovered on ConfigMgr-managed devices for a given list of managed apps,
 * and lets the user export them to CSV. LoadAsync queries either the SQL repository or the
 * ConfigMgr service and wraps each result into DeviceAppInstances. It then refreshes the export
 * command, which is available only while that collection has entries. Query errors are logged and
 * shown in an error dialog, and IsLoading is held true for the whole load. OkCommand ends the
 * dialog with a positive result.
 */
using Microsoft.Win32;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using RallaTix_CsvFactory;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class ConfigMgrManagedDeviceViewModel : ViewModelBase, IManagedDeviceViewModel
    {
        /// <summary>
        /// The managed apps whose discoveries are looked up; LoadAsync passes them unchanged to
        /// whichever source it uses.
        /// </summary>
        private readonly List<ManagedApp> _managedApps;
        private readonly ConfigMgrSqlDbRepository _sqlDbRepository;
        /// <summary>
        /// True routes LoadAsync to the SQL repository, false to the ConfigMgr service.
        /// </summary>
        private readonly bool _interactiveScan;
        private readonly IConfigMgrService _configMgrService;

        public override string FeatureUsageKey => "ConfigMgrManagedDevice";

        public ObservableCollection<DeviceAppInstanceWrapper> DeviceAppInstances { get; } = new ObservableCollection<DeviceAppInstanceWrapper>();
        public ObservableCollection<string> InfoNotes { get; } = new ObservableCollection<string>();

        public ConfigMgrManagedDeviceViewModel(IConfigMgrService configMgrService, ConfigMgrSqlDbRepository sqlDbRepository, List<ManagedApp> managedApps, string target, bool interactiveScan, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            Target = target;
            _configMgrService = configMgrService;
            _managedApps = managedApps;
            _sqlDbRepository = sqlDbRepository;
            _interactiveScan = interactiveScan;
            // Export is enabled only once at least one discovered instance exists; the predicate
            // is checked again only when CanExecuteChanged is raised after loading.
            ExportCsvCommand = new DelegateCommand(OnExportCsvExecute, () => DeviceAppInstances.Any());
            OkCommand = new DelegateCommand(() => DialogResult = true);

            InfoNotes.Add("You can right-click column headers to add a column showing which SQL view the discovery came from.");
            InfoNotes.Add("Data matching accuracy is subject to the limitations of the dataset provided by the ConfigMgr database.");
        }

        /// <summary>
        /// Always false; LoadAsync still raises a change notification for it so bindings re-read
        /// it.
        /// </summary>
        public bool CrumbIsURI => false;
        public ICommand ExportCsvCommand { get; }
        public ICommand OkCommand { get; }
        public string Target { get; set; }

        private void OnExportCsvExecute()
        {
            // The suggested name removes spaces from Target and replaces the "/" and ":" in the
            // short date and time with underscores, since those characters cannot appear in file
            // names; Target "My App" yields a name starting "RallaTix-MyApp". FilterIndex is
            // one-based, so 2 preselects the CSV filter.
            var saveDialog = new SaveFileDialog()
            {
                Filter = "All Files|*.*|CSV Files|*.csv",
                FilterIndex = 2,
                FileName = $"RallaTix-{Target.Replace(" ", string.Empty)}{DateTime.Now.ToShortDateString().Replace("/", "_")}-{DateTime.Now.ToShortTimeString().Replace(":", "_")}.csv"
            };

            // ShowDialog returns a nullable bool; only an explicit true, meaning the user
            // confirmed a path, writes the report.
            if (saveDialog.ShowDialog() == true)
            {
                // The report is built from the underlying models rather than from the wrappers.
                CsvFactory.SaveCsvReport(saveDialog.FileName, DeviceAppInstances.Select(da => da.Model).ToList());
            }
        }

        public override async Task LoadAsync()
        {
            // Set before the try block so the finally block clears it even when the query throws.
            IsLoading = true;
            try
            {
                _uiLogger?.LogDebug($"Querying ConfigMgr for managed device application information... Using {(_interactiveScan ? "SQL DB" : "Service")} for the query");
                var discoveredApps = _interactiveScan ? await _sqlDbRepository.GetDiscoveredApplicationsAsync(_managedApps) : await _configMgrService.GetDiscoveredApplicationsAsync(_managedApps);
                foreach (var appInstance in discoveredApps)
                {
                    DeviceAppInstances.Add(new DeviceAppInstanceWrapper(appInstance));
                }
                (ExportCsvCommand as DelegateCommand).RaiseCanExecuteChanged();
                // The export command is refreshed just before this line so its button enables once
                // rows exist; without that refresh it would stay disabled.
                RaisePropertyChanged(nameof(CrumbIsURI));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while querying ConfigMgr for managed device application information", ex);
                // The exception message is shown to the user; if MessageDialogService is null,
                // only the log entry is written.
                MessageDialogService?.ShowError($"Error querying ConfigMgr for managed device application information: {ex.Message}", "Error");
            }
            finally
            {
                IsLoading = false;
            }
        }
    }
}
