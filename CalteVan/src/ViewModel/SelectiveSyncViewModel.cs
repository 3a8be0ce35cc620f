/*
 * Shows a read-only list of the products chosen for selective sync in an information dialog, with
 * filtering and fixed sorting. The constructor sets the dialog texts, three columns and a
 * three-level sort; LoadAsync copies the list passed in into Items; and ItemFilterCheck decides
 * per item whether it matches the current Filter text.
 */
using TordeNia;
using CalteVan.UIResources;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;

namespace CalteVan.ViewModel
{
    public class SelectiveSyncViewModel : InformationDialogViewModelBase<SelectiveSyncDisplay>
    {
        private readonly List<SelectiveSyncDisplay> _selectedSyncProducts;

        public override string FeatureUsageKey => "SelectiveSync";

        public SelectiveSyncViewModel(List<SelectiveSyncDisplay> selectiveSyncProducts) : base()
        {
            _selectedSyncProducts = selectiveSyncProducts;
            WindowTitle = $"Selective Sync Products";
            ItemType = "Products";
            Target = "Products for Selective Sync";
            Documentation = "https://docs.vendor.example/ui-doc-selective-sync";
            OkButtonText = "OK";
            CancelButtonText = "Cancel";
            ShowCancelButton = true;

            // Rows cannot be selected, because the dialog only lists products.
            IsRowSelectable = false;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Product Name",
                DataField = nameof(SelectiveSyncDisplay.ProductName),
                StartingWidth = 300,
                MinWidth = 220
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Product Type",
                DataField = nameof(SelectiveSyncDisplay.ProductType),
                StartingWidth = 150,
                MinWidth = 120
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Tenant",
                DataField = nameof(SelectiveSyncDisplay.TenantName),
                StartingWidth = 260,
                MinWidth = 260
            });

            // The starting widths of the three columns add up to 710.
            AutoSizeWidth(700, 900);

            // Rows are sorted by product name, then by type, then by tenant, so products with the
            // same name are ordered by type and then by tenant.
            View.SortDescriptions.Add(new SortDescription(nameof(SelectiveSyncDisplay.ProductName), ListSortDirection.Ascending));
            View.SortDescriptions.Add(new SortDescription(nameof(SelectiveSyncDisplay.ProductType), ListSortDirection.Ascending));
            View.SortDescriptions.Add(new SortDescription(nameof(SelectiveSyncDisplay.TenantName), ListSortDirection.Ascending));
        }

        /// <summary>
        /// Runs synchronously despite being async. Products are added in the order given, and the
        /// sort descriptions decide the order on screen.
        /// </summary>
        public override async Task LoadAsync()
        {
            foreach (var syncProduct in _selectedSyncProducts)
            {
                Items.Add(syncProduct);
            }
        }

        protected override bool ItemFilterCheck(SelectiveSyncDisplay item)
        {
            // A null, empty or whitespace filter shows every item.
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            // Both the filter and each field are lower-cased, making the match a case-insensitive
            // substring test; for example, "app" matches a product named "MyApp".
            var filterText = Filter.ToLower();
            // A blank name or tenant counts as no match rather than being lower-cased, while the
            // type is always compared through its string form.
            var nameMatch = !string.IsNullOrWhiteSpace(item.ProductName) && item.ProductName.ToLower().Contains(filterText);
            var typeMatch = item.ProductType.ToString().ToLower().Contains(filterText);
            var tenantMatch = !string.IsNullOrWhiteSpace(item.TenantName) && item.TenantName.ToLower().Contains(filterText);

            return nameMatch || typeMatch || tenantMatch;
        }
    }
}
