/*
 * Runs a wizard that reads a CVE list file, matches its entries against package data, shows the
 * results in a sorted, grouped grid and queues the chosen patches for publishing. CsvFilePath is
 * set by browsing or by reusing the path stored in core settings; every change is validated and
 * refreshes ProcessCommand. OnProcessAsync waits for the package repository, loads WsusUpdate
 * packages and asks the patch service to build patches from the file. It fills both the counting
 * collection and the observable wrapper list behind CveView. OnImport writes the selected
 * available patches, the counts and the unavailable CVE IDs into the settings, saves them and
 * publishes. IsLoading gates every command except Close.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using Microsoft.Win32;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.CVE;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Dtos;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.CVE;

namespace CalteVan.ViewModel;

/// <summary>
/// ViewModel for the CVE CSV Import Wizard.
/// Handles CSV file selection, CVE processing, filtering, grouping, and import workflow.
/// </summary>
public class CveImportWizardViewModel : ViewModelBase, IDataErrorInfo
{
    #region Fields - Dependencies

    private readonly IPackageRepository _packageRepository;
    private readonly ICoreSettingsService _coreSettingsService;
    /// <summary>
    /// Settings object fetched once in the constructor; OnImport fills and saves this same
    /// instance, while PreviousCsvFilePath asks the settings service again on each read.
    /// </summary>
    private readonly CoreSettings _settings;
    /// <summary>
    /// Passed as-is to the patch service in OnProcessAsync; unlike the other dependencies it is not
    /// null-checked.
    /// </summary>
    private readonly List<Vendor> _supportedVendorsForWsus;
    private readonly ICvePatchService _patchManager;
    private readonly IServiceActionClient _serviceActionClient;

    #endregion

    #region Fields - Data

    /// <summary>
    /// Supplies the counts shown in StatusText and copied into settings on import; OnProcessAsync
    /// clears and fills it together with _cveWrappers, so both hold the same patches.
    /// </summary>
    private readonly CvePatchCollection _cveCollection;
    /// <summary>
    /// The grid's source through _cveViewSource; its CollectionChanged handler hooks each added
    /// wrapper's PropertyChanged so selection changes reach ImportCommand.
    /// </summary>
    private readonly ObservableCollection<CvePatchWrapper> _cveWrappers;
    private readonly CollectionViewSource _cveViewSource;

    #endregion

    #region Fields - UI State

    private bool _isGroupedByProduct;
    private bool _isExpanded;
    private bool _isSelectAllChecked;
    public override string FeatureUsageKey => "WsusCveImportWizard";

    #endregion

    #region Fields - CSV File Path

private string _csvFilePath = string.Empty;

    private string _csvFilePathError = string.Empty;



    #endregion



    #region Constructor



    /// <summary>
    /// Throws ArgumentNullException for a null repository, settings service, patch service or
    /// action client. The vendor list and cancellation token are stored unchecked, and a null
    /// messageDialogService keeps the inherited service.
    /// </summary>
    public CveImportWizardViewModel(
        List<Vendor> supportedVendorsForWsus,
        IPackageRepository packageRepository,
        ICoreSettingsService coreSettingsService,
        ICvePatchService cvePatchService,
        IServiceActionClient serviceActionClient,
        CancellationToken cancellationToken,
        AlroRex.UI.Services.IMessageDialogService? messageDialogService = null,
        ILoggerFactory? loggerFactory = null)
        : base(loggerFactory)
    {
        _supportedVendorsForWsus = supportedVendorsForWsus;
        _packageRepository = packageRepository ?? throw new ArgumentNullException(nameof(packageRepository));
        _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
        _cancellationToken = cancellationToken;
        // Runs after the null check on coreSettingsService, so a missing service throws
        // ArgumentNullException rather than NullReferenceException.
        _settings = coreSettingsService.GetCoreSettings();
        _patchManager = cvePatchService ?? throw new ArgumentNullException(nameof(cvePatchService));
        _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
        MessageDialogService = messageDialogService ?? MessageDialogService;

        // Initialize collections
        _cveCollection = new CvePatchCollection();
        _cveWrappers = new ObservableCollection<CvePatchWrapper>();
        // Subscribed before any item is added, so every wrapper added later gets the selection
        // handler.
        _cveWrappers.CollectionChanged += OnCveWrappersCollectionChanged;

        // Initialize view source with sorting and default grouping by Status and CVE
        _cveViewSource = new CollectionViewSource { Source = _cveWrappers };
        // Rows sort by Status, then CveID, VendorName and ProductName.
        _cveViewSource.SortDescriptions.Add(new SortDescription(nameof(CvePatchWrapper.Status), ListSortDirection.Ascending));
        _cveViewSource.SortDescriptions.Add(new SortDescription(nameof(CvePatchWrapper.CveID), ListSortDirection.Ascending));
        _cveViewSource.SortDescriptions.Add(new SortDescription(nameof(CvePatchWrapper.VendorName), ListSortDirection.Ascending));
        _cveViewSource.SortDescriptions.Add(new SortDescription(nameof(CvePatchWrapper.ProductName), ListSortDirection.Ascending));
        // Starts with the same Status-then-CveID grouping that UpdateGrouping builds when
        // IsGroupedByProduct is false.
        _cveViewSource.GroupDescriptions.Add(new PropertyGroupDescription(nameof(CvePatchWrapper.Status)));
        _cveViewSource.GroupDescriptions.Add(new PropertyGroupDescription(nameof(CvePatchWrapper.CveID)));
        // Initialize commands
        InitializeCommands();

        // Browse, Process, Import and LoadPreviousFile all test IsLoading in their CanExecute, so
        // they are refreshed together whenever it changes; CloseCommand has no predicate and needs
        // no refresh.
        PropertyChanged += (s, e) =>
        {
            if (e.PropertyName == nameof(IsLoading))
            {
                UpdateCommandStates(ImportCommand, ProcessCommand, BrowseCommand, LoadPreviousFileCommand);
            }
        };
    }

    #endregion

    #region Properties - Data

    /// <summary>
    /// Gets the collection view for binding to DataGrid.
    /// </summary>
    public ICollectionView CveView => _cveViewSource.View;

    #endregion

    #region Properties - CSV File Path

    /// <summary>
    /// Gets or sets the path to the CSV file to process.
    /// </summary>
    public string CsvFilePath
    {
        get => _csvFilePath;
        set
        {
            // An ordinal comparison skips validation and notifications when the same path is set
            // again.
            if (string.Equals(_csvFilePath, value, StringComparison.Ordinal)) return;
            _csvFilePath = value;
            // Validation runs before RaisePropertyChanged, so when the binding re-reads the
            // IDataErrorInfo indexer it gets the new error text.
            ValidateCsvFilePath();
            RaisePropertyChanged();
            UpdateCommandStates(ProcessCommand);
        }
    }

    /// <summary>
    /// Gets the validation error message for the CSV file path.
    /// </summary>
    public string CsvFilePathError
    {
        get => _csvFilePathError;
        private set => SetProperty(ref _csvFilePathError, value);
    }

    /// <summary>
    /// Gets whether there is a validation error for the CSV file path.
    /// </summary>
    public bool HasCsvFilePathError => !string.IsNullOrEmpty(CsvFilePathError);

    #endregion



    #region Properties - IDataErrorInfo

    /// <summary>
    /// Null means there is no object-level error; only CsvFilePath reports a per-property error.
    /// </summary>
    string IDataErrorInfo.Error => null!;

    string IDataErrorInfo.this[string columnName] => columnName switch
    {
        nameof(CsvFilePath) => CsvFilePathError,
        _ => null!
    };

    #endregion

    #region Properties - Previous File

    /// <summary>
    /// Gets the previously imported CSV file path (if any).
    /// </summary>
    public string PreviousCsvFilePath
    {
        get => _coreSettingsService.GetCoreSettings().CveFilePath;
    }

    /// <summary>
    /// Gets whether there is a previously imported file available.
    /// </summary>
    public bool HasPreviousFile => !string.IsNullOrWhiteSpace(PreviousCsvFilePath);

    #endregion

    #region Properties - UI State

    /// <summary>
    /// Gets or sets whether the CVEs are grouped by product.
    /// </summary>
    public bool IsGroupedByProduct
    {
        get => _isGroupedByProduct;
        set
        {
            // SetProperty returns true only when the value actually changed, so grouping is
            // rebuilt only on a real toggle.
            if (SetProperty(ref _isGroupedByProduct, value))
            {
                UpdateGrouping();
            }
        }
    }

    /// <summary>
    /// Gets or sets whether groups are expanded by default.
    /// </summary>
    public bool IsExpanded
    {
        get => _isExpanded;
        set => SetProperty(ref _isExpanded, value);
    }

    /// <summary>
    /// Gets or sets whether the "Select All" checkbox is checked.
    /// </summary>
    public bool IsSelectAllChecked
    {
        get => _isSelectAllChecked;
        set => SetProperty(ref _isSelectAllChecked, value);
    }

    /// <summary>
    /// Gets the status text showing CVE counts.
    /// </summary>
    public string StatusText => $"CVE Count: {TotalPatchCount} | " +
                                 $"Found In WSUS: {WsusPatchCount} | " +
                                 $"Found In Catalog: {CatalogPatchCount} | " +
                                 $"Not Found: {UnknownPatchCount}";

    #endregion

    #region Properties - Private Computed

    private int TotalPatchCount => _cveCollection.TotalPatchCount;
    private int WsusPatchCount => _cveCollection.WsusPatchCount;
    private int CatalogPatchCount => _cveCollection.CatalogPatchCount;
    private int UnknownPatchCount => _cveCollection.UnknownPatchCount;

    #endregion

    #region Commands

    public ICommand BrowseCommand { get; private set; } = null!;
    public ICommand ProcessCommand { get; private set; } = null!;
    public ICommand ImportCommand { get; private set; } = null!;
    public ICommand CloseCommand { get; private set; } = null!;
    public ICommand LoadPreviousFileCommand { get; private set; } = null!;

    private void InitializeCommands()
    {
       BrowseCommand = new DelegateCommand(
            OnBrowse,
            () => !IsLoading);

        // The async work is awaited inside the lambda; OnProcessAsync and OnImport catch their own
        // exceptions.
        ProcessCommand = new DelegateCommand(async () => await OnProcessAsync(), CanProcess);

        ImportCommand = new DelegateCommand(async () => await OnImport(), CanImport);

        CloseCommand = new DelegateCommand(OnClose);

        LoadPreviousFileCommand = new DelegateCommand(async () => await OnLoadPreviousFileAsync(), CanLoadPreviousFile);
    }

    private void OnBrowse()
    {
        try
        {
             var dialog = new OpenFileDialog
            {
                Filter = "All Supported Files|*.csv;*.txt|CSV Files|*.csv|Txt Files|*.txt|All Files|*.*"
            };

            // ShowDialog returns bool?; comparing with true treats both cancel (false) and null as
            // no selection.
            if (dialog.ShowDialog() == true)
            {
                // Going through the property runs validation and refreshes ProcessCommand.
                CsvFilePath = dialog.FileName;
            }
        }
        catch (Exception ex)
        {
            MessageDialogService.ShowError(ex.Message, "Error", MessageDialogButton.OK);
            _uiLogger?.LogException("Error browsing for CSV file", ex);
        }
    }

    private bool CanProcess()
    {
        return IsCsvFileValid() && !IsLoading;
    }

    private bool CanLoadPreviousFile()
    {
        return HasPreviousFile && !IsLoading;
    }

    private async Task OnLoadPreviousFileAsync()
    {
        // Checked before CsvFilePath is assigned, so a missing previous file leaves the current
        // path untouched.
        if (!System.IO.File.Exists(PreviousCsvFilePath))
        {
            MessageDialogService.ShowError(
                $"The previously imported CVE file no longer exists:\n\n{PreviousCsvFilePath}",
                "File Not Found");
            return;
        }

        CsvFilePath = PreviousCsvFilePath;
        await OnProcessAsync();
    }

    private async Task OnProcessAsync()
    {
        // The same message is shown for an empty path, a missing file or a path that FileInfo
        // rejects, because IsCsvFileValid returns false for all three.
        if (!IsCsvFileValid())
        {
            MessageDialogService.ShowError($"Cannot find the CSV file:\n\n{CsvFilePath}", "File Not Found");
            return;
        }

        try
        {
            IsLoading = true;

            // Clear existing data
            _cveCollection.Clear();
            // Both lists are emptied before any awaited call, so the grid and counts show nothing
            // while packages load.
            _cveWrappers.Clear();
             // Trigger UI update for status counts
            RaisePropertyChanged(nameof(StatusText));
            // A cancelled token or a repository failure lands in the catch below and is shown as
            // an error dialog.
            await _packageRepository.WaitForPackagesToBeReady(_cancellationToken);
            var packages = await _packageRepository.GetPackageDtos(PelbeFen.Enums.ProductType.WsusUpdate);

            // With no packages the file is never parsed, and the wizard shows zero counts.
            if (packages.Any())
            {
                // Parse CSV and match against packages
                var patches = await _patchManager.GetPatches(CsvFilePath,
                    packages.ToImmutableList(),
                    _supportedVendorsForWsus);

                // Add patches to collection
                foreach (var patch in patches)
                {
                    _cveCollection.Add(patch);
                    _cveWrappers.Add(new CvePatchWrapper(patch));
                }
            }

            // Trigger UI update for status counts
            RaisePropertyChanged(nameof(StatusText));
        }
        catch (Exception ex)
        {
            MessageDialogService.ShowError(ex.Message, "Error", MessageDialogButton.OK);
            _uiLogger?.LogException("Error processing CSV file", ex);
        }
        finally
        {
            // Resetting IsLoading in finally re-enables the commands through the PropertyChanged
            // handler, even after an error.
            IsLoading = false;
        }
    }

    private bool CanImport()
    {
        if (IsLoading) return false;

        // Import needs at least one selected wrapper that is both Available and sourced from the
        // catalog.
        return _cveWrappers.Any(w =>
            w.Source == CvePatchSource.Catalog &&
            w.Status == CvePatchStatus.Available &&
            w.IsSelected);
    }

    private async Task OnImport()
    {
        // Rechecked here because the command can be invoked without the CanExecute state having
        // been refreshed.
        if (!CanImport())
        {
             MessageDialogService.ShowError("You must select at least one patch among the available patches.", "Error");
            return;
        }

        IsLoading = true;

        try
        {
            // Update settings
            _settings.CveFilePath = CsvFilePath;
            // Both collections are cleared so the saved settings describe only this run.
            _settings.CveToImport.Clear();
            _settings.UnknownCVEs.Clear();

            foreach (var wrapper in _cveWrappers)
            {
                // Keyed by PackageId; when several selected available wrappers share a package,
                // only the first is stored.
                if (wrapper.Status == CvePatchStatus.Available &&
                    wrapper.IsSelected &&
                    !_settings.CveToImport.ContainsKey(wrapper.PackageId))
                {
                    _settings.CveToImport.Add(wrapper.PackageId, new CvePatchInfo(
                        wrapper.VendorName, wrapper.VendorId,
                        wrapper.ProductName, wrapper.ProductId,
                        wrapper.PackageId));
                }
            }

            _settings.TotalCVECount = TotalPatchCount;
            _settings.TotalCatalogCVECount = CatalogPatchCount;
            _settings.TotalWsusCVECount = WsusPatchCount;

            // Every Unavailable wrapper's CVE ID is recorded whether or not it is selected.
            foreach (var wrapper in _cveWrappers)
            {
                if (wrapper.Status == CvePatchStatus.Unavailable)
                    _settings.UnknownCVEs.Add(wrapper.CveID);
            }

            // The guard is checked after the in-memory settings are filled but before
            // SaveCoreSettings, so a read-only session neither saves nor publishes.
            if (ReadOnlySessionGuard.BlockIfReadOnly(MessageDialogService, "import CVE patches"))
            {
                IsLoading = false;
                return;
            }

            // Execute import
            _coreSettingsService.SaveCoreSettings(_settings);

            // Queue a CVE packages process to the service
            await _serviceActionClient.PublishCvePatchesAsync();

            // Trigger property changes
            RaisePropertyChanged(nameof(PreviousCsvFilePath));
            // PreviousCsvFilePath now reads the saved path, so the previous-file properties and
            // their command are refreshed.
            RaisePropertyChanged(nameof(HasPreviousFile));
            UpdateCommandStates(LoadPreviousFileCommand);

            // Reset before the blocking message, so commands are enabled again while the
            // confirmation is shown.
            IsLoading = false;
            
            MessageDialogService.Show("Selected CVE patches have been queued for publishing.", "CVE Import Wizard");
        }
        catch (Exception ex)
        {
            // There is no finally here, so each exit path resets IsLoading itself.
            IsLoading = false;
            MessageDialogService.ShowError(ex.Message, "Error", MessageDialogButton.OK);
            _uiLogger?.LogException("Error importing CVE patches", ex);
        }
    }

    /// <summary>
    /// Closes the import wizard dialog.
    /// </summary>
    /// <remarks>
    /// A false result indicates the dialog was cancelled rather than confirmed via OK button.
    /// </remarks>
    private void OnClose()
    {
        // Delegate to RequestClose event for standardized dialog closure
        RequestClose?.Invoke(this, false);
    }

    #endregion

    #region Event Handlers

    /// <summary>
    /// Occurs when the ViewModel requests to close the dialog.
    /// </summary>
    public event EventHandler<bool> RequestClose;

    /// <summary>
    /// Hooks wrappers as they are added and unhooks those reported in OldItems.
    /// </summary>
    private void OnCveWrappersCollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
    {
        // Subscribe to new items
        if (e.NewItems != null)
        {
            foreach (CvePatchWrapper wrapper in e.NewItems)
            {
                wrapper.PropertyChanged += OnCvePatchWrapperPropertyChanged;
            }
        }

        // Unsubscribe from old items
        if (e.OldItems != null)
        {
            foreach (CvePatchWrapper wrapper in e.OldItems)
            {
                wrapper.PropertyChanged -= OnCvePatchWrapperPropertyChanged;
            }
        }
    }

    /// <summary>
    /// Only IsSelected feeds CanImport, so other property changes are ignored.
    /// </summary>
    private void OnCvePatchWrapperPropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(CvePatchWrapper.IsSelected))
        {
                UpdateCommandStates(ImportCommand);
        }
    }

    #endregion

    #region Private Methods

    /// <summary>
    /// Checks existence only; the extension rule lives in ValidateCsvFilePath. A path FileInfo
    /// rejects throws, which is caught and gives false.
    /// </summary>
    private bool IsCsvFileValid()
    {
        try
        {
            if (!string.IsNullOrWhiteSpace(CsvFilePath))
            {
                var fileInfo = new System.IO.FileInfo(CsvFilePath);
                return fileInfo.Exists;
            }
        }
        catch (Exception)
        {
        }

        return false;
    }

    /// <summary>
    /// Performs validation on the CSV file path and updates the error property.
    /// </summary>
    private void ValidateCsvFilePath()
    {
        if (string.IsNullOrWhiteSpace(CsvFilePath))
        {
            CsvFilePathError = string.Empty;
            RaisePropertyChanged(nameof(HasCsvFilePathError));
            return;
        }

        try
        {
            var fileInfo = new System.IO.FileInfo(CsvFilePath);
            var ext = fileInfo.Extension?.ToLowerInvariant();

            if (ext != ".csv" && ext != ".txt")
            {
                CsvFilePathError = "File must be a .csv or .txt file.";
            }
            else if (!fileInfo.Exists)
            {
                CsvFilePathError = "The specified file does not exist.";
            }
            else
            {
                CsvFilePathError = string.Empty;
            }
        }
        catch (Exception)
        {
            CsvFilePathError = "The file path contains invalid characters.";
        }

        // HasCsvFilePathError is computed from CsvFilePathError, so it is raised on every path,
        // including the catch.
        RaisePropertyChanged(nameof(HasCsvFilePathError));
    }

    /// <summary>
    /// Status is always the outer group level. Below it come VendorName then ProductName when
    /// grouped by product, or CveID otherwise.
    /// </summary>
    private void UpdateGrouping()
    {
        _cveViewSource.GroupDescriptions.Clear();
        _cveViewSource.GroupDescriptions.Add(new PropertyGroupDescription(nameof(CvePatchWrapper.Status)));
        if (IsGroupedByProduct)
        {
            _cveViewSource.GroupDescriptions.Add(new PropertyGroupDescription(nameof(CvePatchWrapper.VendorName)));
            _cveViewSource.GroupDescriptions.Add(new PropertyGroupDescription(nameof(CvePatchWrapper.ProductName)));
        }
        else
        {
            _cveViewSource.GroupDescriptions.Add(new PropertyGroupDescription(nameof(CvePatchWrapper.CveID)));
        }
    }

    #endregion
}
