/*
 * Turns a text or CSV file of CVE IDs into a reviewable patch list and saves the chosen ones to
 * core settings. Processing downloads and verifies the catalog on a worker thread. CvePatchManager
 * then matches each ID against WSUS and catalog packages, and the results are copied into the
 * collection held in the window resources, which the grouped grid and the counts read. The
 * selection toggles touch only catalog patches with Available status, and Import saves only those,
 * so Process must run first. A successful save closes the window with DialogResult true, and Close
 * closes it with false.
 */
using Microsoft.UpdateServices.Administration;
using Microsoft.Win32;
using RaldaVio;
using AlroRex;
using AlroRex.Net;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CylaTra;
using VellaRix;
using TordeNia;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using Application = System.Windows.Application;
using MessageBox = System.Windows.MessageBox;

namespace BriteLin
{
    /// <summary>
    /// Interaction logic for FrmCVEImportWizard.xaml
    /// </summary>
    public partial class FrmCVEImportWizard : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Each count rescans the collection and counts distinct CVE IDs, so a CVE matched by two
        /// packages counts once here.
        /// </summary>
        public int CatalogPatchCount => _cveCollection.CatalogPatchCount;

        public int TotalPatchCount => _cveCollection.TotalPatchCount;

        public int UnknowPatchCount => _cveCollection.UnknownPatchCount;

        public int WsusPatchCount => _cveCollection.WsusPatchCount;

        /// <summary>
        /// Created once per window. Each GetPatches call clears its CVE ID set and its WSUS package
        /// list, so repeated processing does not carry results over.
        /// </summary>
        public CvePatchManager _patchManager;

        private readonly ICertificateValidationManager _certificateValidator;

        private readonly ICoreSettingsService _coreSettingsService;

        /// <summary>
        /// This starting instance is replaced in the constructor by the one from the window
        /// resources, and all later adds and clears go to that one.
        /// </summary>
        private CvePatchCollection _cveCollection = new CvePatchCollection();

        private string _csvFilePath = string.Empty;

        private readonly CoreSettings _settings;

        /// <summary>
        /// Passed to GetPatches, which gives a matched patch the first vendor and product whose
        /// include and exclude rules match its title.
        /// </summary>
        private List<Vendor> _supportedVendorsForWsus;

        private Uri CatalogUrl { get; }

        private readonly IWsusService _wsusService;

        private IDownloader _downloader;

        /// <summary>
        /// Raises PropertyChanged only when the text actually changes. The path text box binds here
        /// because the constructor makes this window its DataContext.
        /// </summary>
        public string CsvFilePath
        {
            get
            {
                return _csvFilePath;
            }
            set
            {
                if (_csvFilePath != value)
                {
                    _csvFilePath = value;
                    OnPropertyChanged("CsvFilePath");
                }
            }
        }

        /// <summary>
        /// False for a blank path, for a missing file, and for any exception thrown while building
        /// the FileInfo, such as a malformed path.
        /// </summary>
        private bool IsCsvFileExists
        {
            get
            {
                try
                {
                    if (!String.IsNullOrWhiteSpace(CsvFilePath))
                    {
                        return (new System.IO.FileInfo(CsvFilePath).Exists);
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
        }

        /// <summary>
        /// InitializeComponent must run first, because the named controls and the Resources
        /// dictionary used below exist only after it. The data context is set before the saved path
        /// is assigned, so the text box shows that path.
        /// </summary>
        public FrmCVEImportWizard(List<Vendor> supportedVendorsForWsus, Uri catalogUrl, ICoreSettingsService settingsService, IDownloader downloadManager, 
            ICertificateValidationManager certificateValidator, IWsusService wsusService)
        {
            InitializeComponent();

            _certificateValidator = certificateValidator;
            _coreSettingsService = settingsService;
            _wsusService = wsusService;

            _patchManager = new CvePatchManager(_wsusService);
            _settings = settingsService.GetCoreSettings();
            TxtBxCsvFilePath.DataContext = this;
            if (!String.IsNullOrWhiteSpace(_settings.CveFilePath))
            {
                CsvFilePath = _settings.CveFilePath;
            }

            // Using the XAML-declared instance means items added later reach the views built on
            // that resource.
            _cveCollection = (CvePatchCollection)Resources["cveCollection"];
            _supportedVendorsForWsus = supportedVendorsForWsus;
            _downloader = downloadManager;
            CatalogUrl = catalogUrl;
        }

        
        /// <summary>
        /// Picking a file disables Import because the list on screen still belongs to the previous
        /// file. A cancelled dialog leaves the path and the button unchanged.
        /// </summary>
        private void BrowseForCSVFile()
        {
            try
            {
                OpenFileDialog dialog = new OpenFileDialog();
                dialog.Filter =
                   "All Supported Files|*.csv;*.txt|CSV Files|*.csv|Txt Files|*.txt|All Files|*.*";

                var result = dialog.ShowDialog();

                if (result.HasValue && result.Value)
                {
                    CsvFilePath = dialog.FileName;
                    BtnImport.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Covers only the controls used to restart or leave. ProcessCSVFile handles Import, Select
        /// All and Expand All itself.
        /// </summary>
        private void ChangeUIState(bool enabled)
        {
            BtnBrowse.IsEnabled = enabled;
            BtnProcess.IsEnabled = enabled;
            BtnClose.IsEnabled = enabled;
            TxtBxCsvFilePath.IsEnabled = enabled;
            ChkBxGroupByProduct.IsEnabled = enabled;
        }

        /// <summary>
        /// The counts are written as plain text rather than bound, so this must be called after
        /// every change to the collection, as BtnProcess_Click and ProcessCSVFile do.
        /// </summary>
        private void DisplayCount()
        {
            TxtCveCount.Text = $"CVE Count: {_cveCollection.TotalPatchCount}";
            TxtCveInWsus.Text = $"Found in WSUS: {_cveCollection.WsusPatchCount}";
            TxtCveInCatalog.Text = $"Found in the catalog: {_cveCollection.CatalogPatchCount}";
            TxtCveNotFound.Text = $"Not found: {_cveCollection.UnknownPatchCount}";
        }

        /// <summary>
        /// Blocks selection and import while a new list is built, and shows an indeterminate
        /// progress bar for the whole run.
        /// </summary>
        private async Task ProcessCSVFile()
        {
            BtnImport.IsEnabled = false;
            BtnExpandCollapsAll.IsEnabled = false;
            BtnSelectAll.IsEnabled = false;
            Catalog latestCatalog = null;
            PrgBarLoadCSV.Visibility = Visibility.Visible;
            PrgBarLoadCSV.IsIndeterminate = true;
            // Download, signature check and extraction run on a thread pool thread so the window
            // keeps responding. The temporary folder is disposed when the using block ends, after
            // the package list has been built.
            await Task.Run(() =>
            {
                using (DisposableFolder folder = new DisposableFolder(_settings.TemporaryFolderLocation))
                {
                    latestCatalog = new Catalog(folder.FullName, CatalogUrl, _certificateValidator, _downloader, _settings.LocalSdp, _settings.UseSequentialMethod);
                    latestCatalog.Download();
                    // An untrusted catalog is neither extracted nor turned into a package list,
                    // and the user is only warned.
                    if (latestCatalog.IsTrusted())
                    {
                        latestCatalog.Extract();
                        latestCatalog.CreateSingleSdpListFromXmlCatalog();
                    }
                    else
                    {
                        MessageBox.Show("The downloaded catalog is not signed by RallaTix or not trusted.", "Warning",
                            MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
            });

            // The catalog object is non-null whenever its constructor returned, whether or not it
            // was trusted.
            if (latestCatalog != null)
            {
                // After the await, code resumes on the window's thread, so GetPatches runs there,
                // including its blocking WSUS queries. Adding to the bound observable collection
                // from that thread is allowed.
                CvePatchCollection cveFoundList = _patchManager.GetPatches(CsvFilePath, latestCatalog.SdpForAllTarget, _supportedVendorsForWsus);
                // Items are copied into the existing resource collection instead of replacing it,
                // so views bound to it stay attached.
                foreach (CvePatch item in cveFoundList)
                {
                    _cveCollection.Add(item);
                }
            }
            // Counts are shown before the buttons come back, so they match the finished list.
            DisplayCount();
            BtnImport.IsEnabled = true;
            BtnExpandCollapsAll.IsEnabled = true;
            BtnSelectAll.IsEnabled = true;
            PrgBarLoadCSV.IsIndeterminate = false;
            PrgBarLoadCSV.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Each selected Available patch is stored once per package ID. For example, a package
        /// matched by CVE-A and CVE-B appears twice in the list, but only the first entry, with its
        /// vendor and product, reaches CveToImport.
        /// </summary>
        private void SaveSelectedPatches()
        {
            try
            {
                // Both stored lists are cleared first, so each save replaces what an earlier
                // import chose rather than extending it.
                _settings.CveFilePath = CsvFilePath;
                _settings.CveToImport.Clear();
                _settings.UnknownCVEs.Clear();
                foreach (CvePatch item in _cveCollection)
                {
                    if (item.Status == CvePatch.PatchStatus.Available && item.IsSelected)
                    {
                        if (!_settings.CveToImport.ContainsKey(item.SDP.PackageId))
                        {
                            _settings.CveToImport.Add(item.SDP.PackageId,
                            new CvePatchInfo(item.VendorName, item.VendorId, item.ProductName, item.ProductId, item.SDP.PackageId));
                        }
                    }
                }

                // These totals count distinct CVE IDs, so a CVE found both in WSUS and in the
                // catalog adds one to each of those two totals.
                _settings.TotalCVECount = TotalPatchCount;
                _settings.TotalCatalogCVECount = CatalogPatchCount;
                _settings.TotalWsusCVECount = WsusPatchCount;
                foreach (CvePatch item in _cveCollection)
                {
                    // Unavailable patches are created once per CVE with no package, so each
                    // unknown ID is added once.
                    if (item.Status == CvePatch.PatchStatus.Unavailable)
                    {
                        _settings.UnknownCVEs.Add(item.CveID);
                    }
                }
                // DialogResult is set only after the save returns, so a failed save keeps the
                // window open and shows the error.
                _coreSettingsService.SaveCoreSettings(_settings);

                DialogResult = true;
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        
        private void SelectAllAvailablePatches()
        {
            try
            {
                // Only catalog patches carry Available status, so this selects exactly what Import
                // can save. The label flips so that the next click undoes the selection.
                _cveCollection.SelectAll(CvePatch.PatchSource.Catalog, CvePatch.PatchStatus.Available);
                BtnSelectAll.Content = "Unselect All Available";
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        private void ShowError(Exception ex)
        {
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            Logger.Write(ex.Message, Logger.Severity.Errors); 
        }

        private void UnselectAllAvailablePatches()
        {
            try
            {
                _cveCollection.UnselectAll(CvePatch.PatchSource.Catalog, CvePatch.PatchStatus.Available);
                BtnSelectAll.Content = "Select All Available";
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        #region Events

        private void BtnBrowse_Click(object sender, EventArgs e)
        {
            BrowseForCSVFile();
        }

        /// <summary>
        /// The file check runs before anything is cleared, so a missing file leaves the current
        /// list intact. Exceptions from the work reach this catch because the call is awaited
        /// inside the async handler.
        /// </summary>
        private async void BtnProcess_Click(object sender, RoutedEventArgs e)
        {
            if (IsCsvFileExists)
            {
                try
                {
                    ChangeUIState(false);
                    Mouse.OverrideCursor = Cursors.Wait;
                    // Clearing and redisplaying first shows zero counts while the new list is
                    // built.
                    _cveCollection.Clear();
                    DisplayCount();
                    await ProcessCSVFile();
                    // This is kept in memory only; it is persisted when Import saves the settings.
                    _settings.CveFilePath = CsvFilePath;
                }
                catch (Exception ex)
                {
                    ShowError(ex);
                }

                ChangeUIState(true);
                Mouse.OverrideCursor = null;
            }
            else
            {
                MessageBox.Show("Cannot find the CSV file.", "Warning",
                           MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Acts only on the expanders found under the grid at the moment of the click.
        /// </summary>
        private void BtnExpandCollapsAll_Checked(object sender, RoutedEventArgs e)
        {
            Mouse.OverrideCursor = Cursors.Wait;
            // find all Expander objects in the visual tree
            var expanders = VisualTreeHelper.GetVisualChildren<System.Windows.Controls.Expander>(dgvCVEs);

            // for each Expander, set the expanded property to true
            foreach (System.Windows.Controls.Expander expander in expanders)
            {
                expander.IsExpanded = true;
            }
            BtnExpandCollapsAll.Content = "Collapse All";

            Mouse.OverrideCursor = null;
        }

        private void BtnExpandCollapsAll_Unchecked(object sender, RoutedEventArgs e)
        {
            Mouse.OverrideCursor = Cursors.Wait;
            // find all Expander objects in the visual tree
            var expanders = VisualTreeHelper.GetVisualChildren<System.Windows.Controls.Expander>(dgvCVEs);

            // for each Expander, set the expanded property to false
            foreach (System.Windows.Controls.Expander expander in expanders)
            {
                expander.IsExpanded = false;
            }
            BtnExpandCollapsAll.Content = "Expand All";
            Mouse.OverrideCursor = null;
        }

        private void BtnSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            SelectAllAvailablePatches();
        }

        private void BtnSelectAll_Unchecked(object sender, RoutedEventArgs e)
        {
            UnselectAllAvailablePatches();
        }
      
        /// <summary>
        /// IsImportAvailable is true only when some catalog patch is selected, so Import with
        /// nothing chosen leaves the settings untouched.
        /// </summary>
        private void BtnImport_Click(object sender, RoutedEventArgs e)
        {
            if (_cveCollection.IsImportAvailable)
            {
                SaveSelectedPatches();
            }
            else
            {
                MessageBox.Show("You must select at least one patch among the available patches.", "Error",
                    MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }
        }

        private void BtnClose_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void GroupByProduct_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Groups are nested in order: status, then vendor, then product. Clearing first
                // keeps repeated toggles from stacking extra levels.
                CollectionViewSource viewSource = ((CollectionViewSource)Resources["cveView"]);
                viewSource.GroupDescriptions.Clear();
                viewSource.GroupDescriptions.Add(new PropertyGroupDescription("Status"));
                viewSource.GroupDescriptions.Add(new PropertyGroupDescription("VendorName"));
                viewSource.GroupDescriptions.Add(new PropertyGroupDescription("ProductName"));
            }
            catch (Exception)
            {  
            }
        }

        private void GroupByProduct_Unchecked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Without product grouping, patches are grouped by status and then by CVE ID, so
                // packages sharing a CVE sit together.
                CollectionViewSource viewSource = ((CollectionViewSource)Resources["cveView"]);
                viewSource.GroupDescriptions.Clear();
                viewSource.GroupDescriptions.Add(new PropertyGroupDescription("Status"));
                viewSource.GroupDescriptions.Add(new PropertyGroupDescription("CveID"));
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Opens the link through the shell. Handled is set even when the launch fails, and the
        /// failure is only logged.
        /// </summary>
        private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri));
            }
            catch (Exception ex)
            {
                Logger.Write(ex.Message, Logger.Severity.Errors);
            }
            e.Handled = true;
        }

        #endregion

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Copies the handler first, so a subscriber removed between the check and the call cannot
        /// lead to calling null.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
