using CalteVan.UIResources;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// A check-box tree of the supported vendors and products, used where a list of products is
    /// picked by name (the webhook editor's per-product notifications).
    /// </summary>
    public class ProductTreeviewControlViewModel : ViewModelBase
    {
        private string _filterText;

        public ProductTreeviewControlViewModel(List<Vendor> vendors, IList<string> selectedProducts)
            : base(null)
        {
            var selected = new HashSet<string>(selectedProducts ?? new List<string>(), StringComparer.OrdinalIgnoreCase);
            foreach (Vendor vendor in (vendors ?? new List<Vendor>()).OrderBy(v => v.Name, StringComparer.OrdinalIgnoreCase))
            {
                var node = new VendorNode(vendor.Name);
                foreach (Product product in (vendor.Products ?? new List<Product>()).OrderBy(p => p.Name, StringComparer.OrdinalIgnoreCase))
                {
                    node.Products.Add(new ProductNode(product.Name, selected.Contains(product.Name), node));
                }

                node.UpdateCheckState();
                Vendors.Add(node);
            }
        }

        public ObservableCollection<VendorNode> Vendors { get; } = new ObservableCollection<VendorNode>();

        /// <summary>The names of the checked products.</summary>
        public IEnumerable<string> SelectedProducts =>
            Vendors.SelectMany(v => v.Products).Where(p => p.IsChecked).Select(p => p.Name).ToList();

        /// <summary>Shows only the products (and their vendors) whose name contains the text.</summary>
        public string FilterText
        {
            get => _filterText;
            set
            {
                if (SetProperty(ref _filterText, value))
                {
                    foreach (VendorNode vendor in Vendors)
                    {
                        vendor.ApplyFilter(value);
                    }
                }
            }
        }

        public class VendorNode : BindableBase
        {
            private bool? _isChecked = false;
            private bool _isVisible = true;
            private bool _updating;

            public VendorNode(string name)
            {
                Name = name;
            }

            public string Name { get; }

            public ObservableCollection<ProductNode> Products { get; } = new ObservableCollection<ProductNode>();

            public bool IsVisible
            {
                get => _isVisible;
                private set => SetProperty(ref _isVisible, value);
            }

            /// <summary>Checked when every product is, unchecked when none is, else undetermined.</summary>
            public bool? IsChecked
            {
                get => _isChecked;
                set
                {
                    if (!SetProperty(ref _isChecked, value) || _updating || value == null)
                    {
                        return;
                    }

                    _updating = true;
                    try
                    {
                        foreach (ProductNode product in Products)
                        {
                            product.IsChecked = value.Value;
                        }
                    }
                    finally
                    {
                        _updating = false;
                    }
                }
            }

            internal void UpdateCheckState()
            {
                if (_updating)
                {
                    return;
                }

                _updating = true;
                try
                {
                    int checkedCount = Products.Count(p => p.IsChecked);
                    IsChecked = checkedCount == 0 ? false : checkedCount == Products.Count ? true : (bool?)null;
                }
                finally
                {
                    _updating = false;
                }
            }

            internal void ApplyFilter(string filterText)
            {
                foreach (ProductNode product in Products)
                {
                    product.IsVisible = string.IsNullOrWhiteSpace(filterText)
                        || product.Name.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0
                        || Name.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0;
                }

                IsVisible = Products.Any(p => p.IsVisible);
            }
        }

        public class ProductNode : BindableBase
        {
            private readonly VendorNode _vendor;
            private bool _isChecked;
            private bool _isVisible = true;

            public ProductNode(string name, bool isChecked, VendorNode vendor)
            {
                Name = name;
                _isChecked = isChecked;
                _vendor = vendor;
            }

            public string Name { get; }

            public bool IsVisible
            {
                get => _isVisible;
                internal set => SetProperty(ref _isVisible, value);
            }

            public bool IsChecked
            {
                get => _isChecked;
                set
                {
                    if (SetProperty(ref _isChecked, value))
                    {
                        _vendor?.UpdateCheckState();
                    }
                }
            }
        }
    }
}
