using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using CyraTia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Picks the tenant's Intune app categories for a product (Add creates a new category), or, for
    /// several published applications at once, assigns the picked categories to each of them.
    /// </summary>
    public class IntuneAppCategoryViewModel : PickerDialogViewModelBase<IntuneAppCategoryViewModel.CategoryItem>
    {
        private readonly Tenant _tenant;
        private readonly IIntuneClient _intuneClient;
        private readonly List<string> _selectedCategoryIds;
        private readonly List<Dictionary<string, string>> _applications;

        public override string FeatureUsageKey => "IntuneAppCategories";

        public IntuneAppCategoryViewModel(Tenant tenant, IIntuneClient intuneClient, IProgressService progressService, string target,
            List<string> selectedCategoryIds, IValidationService validationService)
            : this(tenant, intuneClient, progressService, validationService)
        {
            Target = target;
            _selectedCategoryIds = selectedCategoryIds ?? new List<string>();
        }

        /// <summary>For published applications: each dictionary holds an app's "id" and "displayName".</summary>
        public IntuneAppCategoryViewModel(Tenant tenant, IIntuneClient intuneClient, IProgressService progressService,
            List<Dictionary<string, string>> applications, IValidationService validationService)
            : this(tenant, intuneClient, progressService, validationService)
        {
            _applications = applications ?? new List<Dictionary<string, string>>();
            _selectedCategoryIds = new List<string>();
            Target = _applications.Count == 1 && _applications[0].TryGetValue("displayName", out string name)
                ? name
                : _applications.Count + " applications";
        }

        private IntuneAppCategoryViewModel(Tenant tenant, IIntuneClient intuneClient, IProgressService progressService, IValidationService validationService)
            : base(null)
        {
            _tenant = tenant ?? throw new ArgumentNullException(nameof(tenant));
            _intuneClient = intuneClient ?? throw new ArgumentNullException(nameof(intuneClient));
            ProgressService = progressService;
            ValidationService = validationService;
            WindowTitle = "Application Categories";
            ItemType = "Categories";
            CanAdd = true;
            CanRefresh = true;
            CanSelectNone = true;
            ColumnConfig.Columns.Add(new Column { Header = "Category", DataField = nameof(CategoryItem.Name), StartingWidth = 300 });
            FitWidthToColumns(70);
            View.SortDescriptions.Add(new SortDescription(nameof(CategoryItem.Name), ListSortDirection.Ascending));
        }

        /// <summary>A category as a row of the picker.</summary>
        public sealed class CategoryItem : BindableBase, ISelectable
        {
            private bool _isSelected;

            public CategoryItem(MobileAppCategory category)
            {
                Category = category;
            }

            public MobileAppCategory Category { get; }
            public string Id => Category.id;
            public string Name => Category.displayName;

            public bool IsSelected
            {
                get => _isSelected;
                set => SetProperty(ref _isSelected, value);
            }
        }

        /// <summary>The name that Add gives the new category.</summary>
        public string NewCategoryName { get; set; }

        public override Task LoadAsync() => LoadCategoriesAsync(false);

        public override Task RefreshAsync() => LoadCategoriesAsync(true);

        protected override bool ItemFilterCheck(CategoryItem item)
        {
            return string.IsNullOrWhiteSpace(Filter) || (item.Name ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>Creates the category named <see cref="NewCategoryName"/> in the tenant and picks it.</summary>
        protected override async void OnAddExecute()
        {
            string name = NewCategoryName?.Trim();
            string error = string.IsNullOrEmpty(name) ? "Enter the name of the new category." : ValidationService?.ValidateCategoryName(name);
            if (error != null)
            {
                MessageDialogService?.ShowError(error, WindowTitle);
                return;
            }

            MobileAppCategory created = await ExecuteConfigApiCallAsync(
                () => _intuneClient.CreateAppCategoryAsync(_tenant.Id, new MobileAppCategory { displayName = name }),
                "creating the category " + name, "Create Category Failed").ConfigureAwait(true);
            if (created != null)
            {
                Items.Add(new CategoryItem(created) { IsSelected = true });
                NewCategoryName = string.Empty;
                RaisePropertyChanged(nameof(NewCategoryName));
            }
        }

        /// <summary>For published applications OK assigns the picked categories to each; otherwise the caller reads them.</summary>
        protected override async void OnOkExecute()
        {
            if (_applications == null)
            {
                DialogResult = true;
                return;
            }

            List<MobileAppCategory> picked = Items.Where(i => i.IsSelected).Select(i => i.Category).ToList();
            IsLoading = true;
            bool allAssigned = true;
            try
            {
                foreach (Dictionary<string, string> app in _applications)
                {
                    if (!app.TryGetValue("id", out string appId))
                    {
                        continue;
                    }

                    foreach (MobileAppCategory category in picked)
                    {
                        allAssigned &= await ExecuteConfigApiCallAsync(() => _intuneClient.AssignAppCategory(_tenant.Id, appId, category.id),
                            "assigning the category " + category.displayName, "Assign Category Failed").ConfigureAwait(true);
                    }
                }
            }
            finally
            {
                IsLoading = false;
            }

            if (allAssigned)
            {
                DialogResult = true;
            }
        }

        private async Task LoadCategoriesAsync(bool refresh)
        {
            IsLoading = true;
            try
            {
                MobileAppCategoryCollection categories = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.GetAppCategoriesAsync(_tenant.Id, refresh), "loading the app categories", "Load Failed").ConfigureAwait(true);
                if (categories?.Items == null)
                {
                    return;
                }

                Items.Clear();
                foreach (MobileAppCategory category in categories.Items.Where(c => !c.IsUpdateClassification))
                {
                    Items.Add(new CategoryItem(category));
                }

                SetSelectedItemIds(_selectedCategoryIds);
            }
            finally
            {
                IsLoading = false;
            }
        }
    }
}
