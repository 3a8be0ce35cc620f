/*
 * Backs the dialog for editing which ConfigMgr security scopes apply to a target, including an
 * enforce option whose initial value comes from the caller. The constructor sets the columns, the
 * width and a sort by scope name. LoadAsync fetches the scopes through ExecuteConfigApiCallAsync,
 * wraps them into Items, then selects the caller's scope IDs. When the caller passed no IDs, one
 * fixed default scope ID is selected instead, so an empty incoming list still results in a
 * preselected row if that scope exists.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia.ConfigMgr;
using CalteVan.UIResources;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel
{
    public class SmsSecuredCategoryViewModel : PickerDialogViewModelBase<SmsSecuredCategoryWrapper>
    {
        /// <summary>
        /// Scope IDs passed in by the caller; this must not be null, because loading calls Any on
        /// it.
        /// </summary>
        private readonly ICollection<string> _selectedItems;
        private readonly IConfigMgrService _configMgrService;

        public override string FeatureUsageKey => "ConfigMgrSecuredCategory";

        public SmsSecuredCategoryViewModel(IConfigMgrService configMgrService, string target, List<string> selectedSecurityScopes, bool enforceScopes)
            : base(null)
        {
            _configMgrService = configMgrService;
            // Sets the initial state of the enforce toggle, which CanEnforce below makes available
            // to the user.
            Enforce = enforceScopes;
            ItemType = "Security Scopes";
            Target = target;
            WindowTitle = "Edit Security Scopes";
            Documentation = "https://docs.example/ui-doc-configmgr-select-scopes";

            CanEnforce = true;
            CanRefresh = true;
            CanAdd = false;
            CanRemove = false;
            CanReset = false;
            // With this off, the last column keeps its own width instead of stretching to fill the
            // remaining space.
            ColumnConfig.LastColumnFillsSpace = false;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Scope",
                DataField = "CategoryName",
                StartingWidth = 150
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Description",
                DataField = "CategoryDescription",
                DataType = ColumnDataType.LongText
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Id",
                Visibility = Visibility.Collapsed,
                DataField = "Id"
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Number of Admins",
                Visibility = Visibility.Collapsed,
                DataField = "NumberOfAdmins",
                DataType = ColumnDataType.Integer
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Number of Objects",
                DataField = "NumberOfObjects",
                DataType = ColumnDataType.Integer
            });

            FitWidthToColumns(70);
            // Rows start sorted by scope name in ascending order.
            View.SortDescriptions.Add(new SortDescription(nameof(SmsSecuredCategoryWrapper.CategoryName), ListSortDirection.Ascending));
            _selectedItems = selectedSecurityScopes;
        }

        protected override bool ItemFilterCheck(SmsSecuredCategoryWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            var lowerCaseFilter = Filter.ToLower();
            // Case-insensitive substring match on scope name or description; blank fields are
            // skipped, so they never match.
            return (!string.IsNullOrWhiteSpace(item.CategoryName) && item.CategoryName.ToLower().Contains(lowerCaseFilter)) ||
                   (!string.IsNullOrWhiteSpace(item.CategoryDescription) && item.CategoryDescription.ToLower().Contains(lowerCaseFilter));
        }

        public override async Task LoadAsync()
        {
            await ExecuteConfigApiCallAsync(LoadSecurityScopesAsync, "loading Security Scopes", "Operation Failed");
        }

        private async Task LoadSecurityScopesAsync()
        {
            // Clearing first means a reload replaces the list instead of appending to it.
            Items.Clear();
            var scopes = new List<SmsSecuredCategory>();
            // The service result is copied into a concrete list before each scope is wrapped.
            scopes.AddRange(await _configMgrService.GetSecurityScopesAsync());
            foreach (var scope in scopes)
            {
                var wrappedScope = new SmsSecuredCategoryWrapper(scope);
                Items.Add(wrappedScope);
            }
            // Selection runs only after all scopes are in Items, so each requested ID can be
            // matched to its row.
            if (_selectedItems.Any())
            {
                SetSelectedItemIds(_selectedItems);
            }
            else
            {
                // When the caller supplied no IDs, the scope with ID "SMS00UNA" is selected.
                SetSelectedItemIds(new List<string> { "SMS00UNA" });
            }
        }
    }
}
