using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using TordeNia;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// The root node of a product tree: every vendor of the catalog. Its check box follows the
    /// vendors (checked, cleared or mixed) and, when set, selects or clears the visible products of
    /// every vendor.
    /// </summary>
    public class AllVendorsWrapper : ModelWrapper<AllVendors>
    {
        private bool? _selected = false;
        private bool _expanded;
        private bool _hasVisibleProducts = true;

        public AllVendorsWrapper(AllVendors model) : base(model)
        {
            Vendors = new ObservableCollection<VendorWrapper>();
        }

        public ObservableCollection<VendorWrapper> Vendors { get; }

        public bool Expanded
        {
            get => _expanded;
            set => SetProperty(ref _expanded, value);
        }

        /// <summary>
        /// True while at least one vendor has a product that passes the current filters.
        /// </summary>
        public bool HasVisibleProducts
        {
            get => _hasVisibleProducts;
            private set => SetProperty(ref _hasVisibleProducts, value);
        }

        /// <summary>
        /// Asked before a bulk selection with the products about to be selected; returns the ones
        /// to leave unselected (null: none).
        /// </summary>
        public Func<List<ProductWrapper>, HashSet<ProductWrapper>> BulkSelectionValidator { get; set; }

        /// <summary>
        /// Checked when every vendor is, cleared when none is, null (mixed) otherwise. Setting it
        /// selects or clears the visible products of every vendor; null is ignored.
        /// </summary>
        public bool? Selected
        {
            get => _selected;
            set
            {
                if (value == null || _selected == value)
                    return;

                var vendors = Vendors.Where(v => v.HasVisibleProducts).ToList();
                HashSet<ProductWrapper> exclusions = null;
                if (value == true && BulkSelectionValidator != null)
                {
                    var toValidate = vendors.SelectMany(v => v.Products).Where(p => p.Selected != true).ToList();
                    if (toValidate.Count > 0)
                        exclusions = BulkSelectionValidator(toValidate);
                }

                foreach (var vendor in vendors)
                {
                    vendor.SetIsSelectedBulk(value.Value, exclusions);
                }

                VerifyCheckState();
            }
        }

        /// <summary>
        /// Re-reads the check state from the vendors with visible products; with none it is cleared.
        /// </summary>
        public void VerifyCheckState()
        {
            bool? result = null;
            var count = 0;
            foreach (var vendor in Vendors.Where(v => v.HasVisibleProducts))
            {
                if (count == 0)
                    result = vendor.Selected;
                else if (result != vendor.Selected)
                {
                    result = null;
                    break;
                }

                count++;
            }

            if (count == 0)
                result = false;

            if (_selected != result)
            {
                _selected = result;
                RaisePropertyChanged(nameof(Selected));
            }
        }

        /// <summary>
        /// Called by a vendor whose HasVisibleProducts flipped.
        /// </summary>
        public void NotifyHasVisibleProductsChanged()
        {
            HasVisibleProducts = Vendors.Any(v => v.HasVisibleProducts);
        }
    }
}
