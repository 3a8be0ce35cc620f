/*
 * Wraps a SelectiveSyncDisplay model for binding, keeping two selection flags, a product type and
 * a tenant name in the wrapper, while ProductName goes through the base class's GetValue and
 * SetValue.
 */
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper
{
    public class SelectiveSyncProductWrapper : ModelWrapper<SelectiveSyncDisplay>, ISelectable
    {
        private bool _isRowSelected;
        private bool _isSelected;
        private ProductType _productType;
        private string _tenantName;

        public SelectiveSyncProductWrapper(SelectiveSyncDisplay model) : base(model)
        {
        }

        /// <summary>
        /// Only this constructor sets ProductType and TenantName; the one-argument constructor
        /// leaves the enum at its default and the tenant name null.
        /// </summary>
        public SelectiveSyncProductWrapper(SelectiveSyncDisplay model, ProductType productType, string tenantName) :
            base(model)
        {
            ProductType = productType;
            TenantName = tenantName;
        }

        /// <summary>
        /// Recomputed on each read, e.g. product name "Mail" with a type named Cloud gives
        /// "MailCloud".
        /// </summary>
        public string Id => Model.ProductName + ProductType.ToString();
        /// <summary>
        /// Stored apart from IsSelected, so a row's selection and its checkbox can differ.
        /// </summary>
        public bool IsRowSelected
        {
            get => _isRowSelected;
            set => SetProperty(ref _isRowSelected, value);
        }
        /// <summary>
        /// Returns if a checkbox is selected or not for backend work.
        /// </summary>
        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
        public string ProductName
        {
            get => GetValue<string>();
            set => SetValue(value);
        }
        public ProductType ProductType
        {
            get => _productType;
            set => SetProperty(ref _productType, value);
        }
        public string TenantName
        {
            get => _tenantName;
            set => SetProperty(ref _tenantName, value);
        }
    }
}
