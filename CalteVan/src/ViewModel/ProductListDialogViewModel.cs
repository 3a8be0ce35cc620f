/*
 * Shows a list of plain product names in a Yes/No information dialog. Each string is wrapped in
 * ProductItemWrapper so that the "Name" column, the sort and the filter all have a property to
 * read. The constructor only configures the window, columns and sort order. Rows appear once
 * LoadAsync runs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Simple wrapper for product display in information dialogs.
    /// </summary>
    public class ProductItemWrapper
    {
        public ProductItemWrapper(string name)
        {
            // A null name becomes empty, so sorting and filtering never meet null.
            Name = name ?? string.Empty;
        }

        public string Name { get; }
    }

    /// <summary>
    /// ViewModel for displaying a list of products in an information dialog.
    /// </summary>
    public class ProductListDialogViewModel : InformationDialogViewModelBase<ProductItemWrapper>
    {
        private readonly List<string> _products;

        public override string FeatureUsageKey => "ProductListDialog";

        public ProductListDialogViewModel(string title, string message, List<string> products)
            : base(null)
        {
            _products = products ?? new List<string>();

            WindowWidth = 450;
            WindowHeight = 400;
            WindowTitle = title ?? "Product List";
            ItemType = "Products";
            Target = message ?? string.Empty;
            // The OK and Cancel buttons are relabelled Yes and No.
            OkButtonText = "Yes";
            CancelButtonText = "No";
            ShowCancelButton = true;

            // Configure columns
            ColumnConfig.Columns.Add(new Column { Header = "Product", DataField = "Name", StartingWidth = 400 });

            // Configure view
            View.SortDescriptions.Add(new SortDescription("Name", ListSortDirection.Ascending));
        }

        /// <summary>
        /// Adds one row per string, duplicates included, in list order, and the view then sorts the
        /// rows by Name. The work is synchronous; awaiting the completed task only satisfies the
        /// async signature.
        /// </summary>
        public override async Task LoadAsync()
        {
            foreach (var product in _products)
            {
                Items.Add(new ProductItemWrapper(product));
            }

            await Task.CompletedTask;
        }

        /// <summary>
        /// A blank filter passes every row. Otherwise the filter is a case-insensitive substring
        /// match, so "view" matches "Report Viewer". Empty names never match a non-blank filter.
        /// </summary>
        protected override bool ItemFilterCheck(ProductItemWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            return !string.IsNullOrWhiteSpace(item.Name) &&
                   item.Name.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
