/*
 * Shows a read-only, filterable, sorted table of the products chosen for selective sync. The
 * constructor sets the dialog text, three columns and a three-level sort. LoadAsync copies the
 * supplied list into Items, and ItemFilterCheck decides which rows match the filter text.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using TordeNia;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    public class SelectiveSyncViewModel : InformationDialogViewModelBase<SelectiveSyncDisplay>
    {
        private readonly List<SelectiveSyncDisplay> _selectedSyncProducts;

        public override string FeatureUsageKey => "SelectiveSync";

        public SelectiveSyncViewModel(List<SelectiveSyncDisplay> selectiveSyncProducts) : base()
        {
            _selectedSyncProducts = selectiveSyncProducts;

            WindowTitle = "Selective Sync Products";
            ItemType = "Products";
            Target = "Products for Selective Sync";
            Documentation = "https://docs.vendor.example/ui-doc-selective-sync";
            OkButtonText = "OK";
            CancelButtonText = "Cancel";
            ShowCancelButton = true;
            // Rows are for display only and cannot be selected.
            IsRowSelectable = false;

            // Each DataField names the SelectiveSyncDisplay property its column binds to; the sort
            // and filter below use the same three properties.
            ColumnConfig.Columns.Add(new Column { Header = "Product Name", DataField = "ProductName", StartingWidth = 300, MinWidth = 220 });
            ColumnConfig.Columns.Add(new Column { Header = "Product Type", DataField = "ProductType", StartingWidth = 150, MinWidth = 120 });
            ColumnConfig.Columns.Add(new Column { Header = "Tenant", DataField = "TenantName", StartingWidth = 260, MinWidth = 260 });

            AutoSizeWidth(700, 900, 50);

            // Rows sort by product name, with product type and then tenant name breaking ties.
            View.SortDescriptions.Add(new SortDescription("ProductName", ListSortDirection.Ascending));
            View.SortDescriptions.Add(new SortDescription("ProductType", ListSortDirection.Ascending));
            View.SortDescriptions.Add(new SortDescription("TenantName", ListSortDirection.Ascending));
        }

        public async override Task LoadAsync()
        {
            // Items is filled from the list given to the constructor; the method contains no
            // await.
            foreach (SelectiveSyncDisplay product in _selectedSyncProducts)
            {
                Items.Add(product);
            }
        }
        protected override bool ItemFilterCheck(SelectiveSyncDisplay item)
        {
            // An empty or whitespace filter shows every row.
            if (string.IsNullOrWhiteSpace(Filter))
                return true;

            // Matching is a case-insensitive substring test on name, type or tenant: a filter of
            // "App" matches a product named "MyApp". Blank names and tenants never match, while
            // the product type is always converted to text and checked.
            string lowerFilter = Filter.ToLower();

            bool productNameMatch = !string.IsNullOrWhiteSpace(item.ProductName) && item.ProductName.ToLower().Contains(lowerFilter);
            bool productTypeMatch = item.ProductType.ToString().ToLower().Contains(lowerFilter);
            bool tenantNameMatch = !string.IsNullOrWhiteSpace(item.TenantName) && item.TenantName.ToLower().Contains(lowerFilter);

            return productNameMatch || productTypeMatch || tenantNameMatch;
        }
    }
}
