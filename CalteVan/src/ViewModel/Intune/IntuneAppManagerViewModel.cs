using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Intune;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.Intune;
using TordeNia.Intune;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Intune
{
    /// <summary>Which published objects the Intune application manager lists.</summary>
    public enum IntuneAppManagerObjectType
    {
        All,
        Applications,
        CatalogApplications,
        CustomApplications,
        Updates,
        CatalogUpdates,
        CustomUpdates
    }

    /// <summary>
    /// The Intune Application (or Update) Manager: lists the tenant's Win32 apps with their
    /// installation counts and deletes applications or their assignments, extracts packages and
    /// shows the installation report.
    /// </summary>
    public class IntuneAppManagerViewModel : CollectionViewModelBase<Win32LoBAppWrapper>
    {
        /// <summary>The note markers of the apps and updates that this product published.</summary>
        private static readonly string[] PublishedMarkers = { "pmpupdateid:", "pmpcustomupdateid:", "pmpappid:", "pmpcustomappid:" };

        private readonly Tenant _tenant;
        private readonly IIntuneClient _intuneClient;
        private readonly IProgressService _progressService;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IProductSelectionsClient _productSelectionsClient;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private CancellationTokenSource _loadCancellation;
        private IntuneAppManagerObjectType _objectType;
        private bool _onlyPublishedByProduct = true;
        private string _searchText;
        private string _statusText;

        public IntuneAppManagerViewModel(
            Tenant tenant,
            IIntuneClient intuneClient,
            IProgressService progressService,
            ISubFormFactory subFormFactory,
            IProductSelectionsClient productSelectionsClient,
            ICloudConnectionApiClient cloudConnectionApiClient,
            bool isUpdatesManager,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _tenant = tenant ?? throw new ArgumentNullException(nameof(tenant));
            _intuneClient = intuneClient ?? throw new ArgumentNullException(nameof(intuneClient));
            _progressService = progressService;
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _productSelectionsClient = productSelectionsClient;
            _cloudConnectionApiClient = cloudConnectionApiClient;
            IsUpdatesManager = isUpdatesManager;
            _objectType = isUpdatesManager ? IntuneAppManagerObjectType.Updates : IntuneAppManagerObjectType.Applications;
            Title = isUpdatesManager ? "Intune Update Manager" : "Intune Application Manager";

            View.SortDescriptions.Add(new SortDescription(nameof(Win32LoBAppWrapper.DisplayName), ListSortDirection.Ascending));

            QueryCommand = new DelegateCommand(async () => await LoadAsync(false), () => !IsLoading);
            SelectAllCommand = new DelegateCommand(SelectAll, () => Items.Count > 0);
            SelectNoneCommand = new DelegateCommand(SelectNone, () => SelectedItemsCount > 0);
            DeleteApplicationsCommand = new DelegateCommand(async () => await DeleteApplicationsAsync(), () => !IsLoading && SelectedItemsCount > 0);
            DeleteAssignmentsCommand = new DelegateCommand(async () => await DeleteAssignmentsAsync(), () => !IsLoading && SelectedItems.Any(a => a.IsAssigned));
            ExtractPackagesCommand = new DelegateCommand(async () => await ExtractPackagesAsync(), () => !IsLoading && SelectedItems.Any(a => a.CanExtractPackage));
            ShowReportCommand = new DelegateCommand(ShowReport, () => !IsLoading && Items.Count > 0);
        }

        public bool IsUpdatesManager { get; }

        public string TenantDisplayName => _tenant.AuthenticationSettings?.FriendlyName ?? _tenant.Id.ToString();

        public IntuneAppManagerObjectType ObjectType
        {
            get => _objectType;
            set
            {
                if (SetProperty(ref _objectType, value))
                {
                    RefreshFilter();
                }
            }
        }

        /// <summary>Lists only what this product published (the default), or every Win32 app.</summary>
        public bool OnlyPublishedByProduct
        {
            get => _onlyPublishedByProduct;
            set
            {
                if (SetProperty(ref _onlyPublishedByProduct, value))
                {
                    RefreshFilter();
                }
            }
        }

        public string SearchText
        {
            get => _searchText;
            set
            {
                if (SetProperty(ref _searchText, value))
                {
                    RefreshFilter();
                }
            }
        }

        public string StatusText
        {
            get => _statusText;
            private set => SetProperty(ref _statusText, value);
        }

        public ICommand QueryCommand { get; }
        public ICommand SelectAllCommand { get; }
        public ICommand SelectNoneCommand { get; }
        public ICommand DeleteApplicationsCommand { get; }
        public ICommand DeleteAssignmentsCommand { get; }
        public ICommand ExtractPackagesCommand { get; }
        public ICommand ShowReportCommand { get; }

        public override bool FilterMethod(Win32LoBAppWrapper app) => Matches(app.Notes, app.IsUpdate, app.IsCustom, app.DisplayName, app.Publisher, ObjectType, OnlyPublishedByProduct, SearchText);

        /// <summary>
        /// The list's filter: the scope (published by this product, from the app's notes), the object
        /// type and the search text (name or publisher, any case).
        /// </summary>
        public static bool Matches(string notes, bool isUpdate, bool isCustom, string displayName, string publisher,
            IntuneAppManagerObjectType objectType, bool onlyPublishedByProduct, string searchText)
        {
            if (onlyPublishedByProduct)
            {
                string lowered = notes?.ToLowerInvariant() ?? string.Empty;
                if (!PublishedMarkers.Any(lowered.Contains))
                {
                    return false;
                }
            }

            bool typeMatches = objectType switch
            {
                IntuneAppManagerObjectType.Applications => !isUpdate,
                IntuneAppManagerObjectType.CatalogApplications => !isUpdate && !isCustom,
                IntuneAppManagerObjectType.CustomApplications => !isUpdate && isCustom,
                IntuneAppManagerObjectType.Updates => isUpdate,
                IntuneAppManagerObjectType.CatalogUpdates => isUpdate && !isCustom,
                IntuneAppManagerObjectType.CustomUpdates => isUpdate && isCustom,
                _ => true
            };
            if (!typeMatches)
            {
                return false;
            }

            return string.IsNullOrWhiteSpace(searchText)
                || (displayName?.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) ?? -1) >= 0
                || (publisher?.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) ?? -1) >= 0;
        }

        public override Task LoadAsync() => LoadAsync(true);

        /// <summary>
        /// Reads the tenant's Win32 apps and their installation report (from the service's cache
        /// unless a fresh query is asked for) and the packages' encryption infos for extraction.
        /// </summary>
        public async Task LoadAsync(bool useCache)
        {
            CancelOngoingOperations();
            _loadCancellation = new CancellationTokenSource();
            CancellationToken token = _loadCancellation.Token;
            IsLoading = true;
            StatusText = "Loading applications…";
            UpdateAllCommandStates();
            try
            {
                Task<List<Win32LoBApp>> appsTask = _intuneClient.GetCachedApplicationListAsync(_tenant.Id, useCache, token);
                Task<IEnumerable<AppInstallationStatusItem>> statusTask = _intuneClient.GetAppInstallStatus(_tenant.Id, useCache, TenantDisplayName, token);
                List<Win32LoBApp> apps = await appsTask.ConfigureAwait(true) ?? new List<Win32LoBApp>();
                List<AppInstallationStatusItem> statuses;
                try
                {
                    statuses = (await statusTask.ConfigureAwait(true))?.ToList() ?? new List<AppInstallationStatusItem>();
                }
                catch (Exception ex) when (!(ex is OperationCanceledException))
                {
                    // Without the report every counter reads "n/a"; the list is still shown.
                    _uiLogger?.LogException("while reading the app installation status", ex);
                    statuses = new List<AppInstallationStatusItem>();
                }

                List<PackageEncryptionInfo> encryptionInfos = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.GetPackageEncryptionInfos(_tenant.Id), "reading the package encryption infos", "Intune").ConfigureAwait(true)
                    ?? new List<PackageEncryptionInfo>();

                token.ThrowIfCancellationRequested();
                ClearItems();
                var wrappers = new List<Win32LoBAppWrapper>();
                foreach (Win32LoBApp app in apps)
                {
                    var wrapper = new Win32LoBAppWrapper(app);
                    AppInstallationStatusItem status = statuses.FirstOrDefault(s => string.Equals(s.ApplicationId, app.id, StringComparison.OrdinalIgnoreCase));
                    if (status != null)
                    {
                        wrapper.ApplyInstallationStatus(status);
                    }

                    if (encryptionInfos.Any(e => string.Equals(e.AppId.ToString(), app.id, StringComparison.OrdinalIgnoreCase)))
                    {
                        wrapper.UpdateExtractPackageTooltip("Extract the package's content to a folder.");
                    }

                    wrappers.Add(wrapper);
                }

                AddItems(wrappers);
                StatusText = $"{FilteredCount} of {Items.Count} applications shown, last queried {DateTime.Now:g}";
            }
            catch (OperationCanceledException)
            {
                _uiLogger?.LogInformation("Intune application manager: the load was cancelled.");
                ClearItems();
                StatusText = "The query was cancelled.";
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error loading the Intune applications", ex);
                StatusText = "The applications could not be loaded.";
                MessageDialogService?.ShowError($"Failed to load applications: {ex.Message}", "Load Error", MessageDialogButton.OK);
            }
            finally
            {
                IsLoading = false;
                UpdateAllCommandStates();
            }
        }

        /// <summary>Stops a running query (the window is closing); may be called more than once.</summary>
        public void CancelOngoingOperations()
        {
            try
            {
                _loadCancellation?.Cancel();
            }
            catch (ObjectDisposedException)
            {
            }
        }

        protected override void OnSelectionChanged()
        {
            base.OnSelectionChanged();
            UpdateAllCommandStates();
        }

        private void RefreshFilter()
        {
            RefreshView();
            RaisePropertyChanged(nameof(FilteredCount));
        }

        private void UpdateAllCommandStates()
        {
            UpdateCommandStates(QueryCommand, SelectAllCommand, SelectNoneCommand, DeleteApplicationsCommand,
                DeleteAssignmentsCommand, ExtractPackagesCommand, ShowReportCommand);
        }

        private async Task DeleteApplicationsAsync()
        {
            List<Win32LoBAppWrapper> selected = SelectedItems.Where(FilterMethod).ToList();
            if (selected.Count == 0 || !Confirm($"Are you sure you want to delete {selected.Count} application{(selected.Count > 1 ? "s" : "")}?", "Delete Applications"))
            {
                return;
            }

            IsLoading = true;
            UpdateAllCommandStates();
            try
            {
                foreach (Win32LoBAppWrapper app in selected)
                {
                    if (await ExecuteConfigApiCallAsync(() => _intuneClient.DeleteApplication(_tenant.Id, app.Id),
                        "deleting the application " + app.DisplayName, "Delete Applications").ConfigureAwait(true))
                    {
                        RemoveItem(app);
                    }
                }
            }
            finally
            {
                IsLoading = false;
                UpdateAllCommandStates();
            }
        }

        private async Task DeleteAssignmentsAsync()
        {
            List<Win32LoBAppWrapper> selected = SelectedItems.Where(a => a.IsAssigned).ToList();
            if (selected.Count == 0 || !Confirm($"Are you sure you want to delete all assignments for {selected.Count} application{(selected.Count > 1 ? "s" : "")}?", "Delete Assignments"))
            {
                return;
            }

            IsLoading = true;
            UpdateAllCommandStates();
            try
            {
                foreach (Win32LoBAppWrapper app in selected)
                {
                    if (await ExecuteConfigApiCallAsync(() => _intuneClient.DeleteAssignment(_tenant.Id, app.Id),
                        "deleting the assignments of " + app.DisplayName, "Delete Assignments").ConfigureAwait(true))
                    {
                        app.IsAssigned = false;
                    }
                }
            }
            finally
            {
                IsLoading = false;
                UpdateAllCommandStates();
            }
        }

        /// <summary>Extracts the content of the selected packages that have encryption infos.</summary>
        private async Task ExtractPackagesAsync()
        {
            List<PackageEncryptionInfo> infos = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetPackageEncryptionInfos(_tenant.Id), "reading the package encryption infos", "Extract Packages").ConfigureAwait(true);
            if (infos == null)
            {
                return;
            }

            var collection = new PackageEncryptionInfoCollection();
            infos.ForEach(collection.AddItem);
            _subFormFactory.CreateIntuneBulkExtractView(_tenant, collection, SelectedItems.Where(a => a.CanExtractPackage).ToList()).ShowDialog();
        }

        private void ShowReport()
        {
            _subFormFactory.CreateIntuneReportDashboardView(View.Cast<Win32LoBAppWrapper>().ToList(), TenantDisplayName).ShowDialog();
        }

        private bool Confirm(string message, string caption)
        {
            return MessageDialogService?.ShowQuestion(message, caption, MessageDialogButton.YesNo) == MessageDialogResult.Yes;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                CancelOngoingOperations();
                _loadCancellation?.Dispose();
            }

            base.Dispose(disposing);
        }
    }
}
