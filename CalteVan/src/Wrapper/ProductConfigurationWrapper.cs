using TordeNia;
using System;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Wrapper for ProductConfiguration with Selected property for UI binding
    /// </summary>
    public class ProductConfigurationWrapper : ModelWrapper<ProductConfiguration>
    {
        private bool? _selected;

        public ProductConfigurationWrapper(ProductConfiguration model, ProductWrapper parentProduct) : base(model)
        {
            ParentProduct = parentProduct;
            // A null model starts unselected rather than indeterminate, so Selected is only ever
            // null when set that way from outside.
            _selected = model?.Enabled ?? false;
        }

        /// <summary>
        /// Reference to parent product for cascade operations
        /// </summary>
        public ProductWrapper ParentProduct { get; }

        /// <summary>
        /// Configuration ID (read-only)
        /// </summary>
        public Guid ConfigId => Model?.ConfigId ?? Guid.Empty;

        /// <summary>
        /// Configuration name
        /// </summary>
        public string Name
        {
            get => GetValue<string>();
            set
            {
                SetValue(value);
                // DisplayName is computed from Name, so it gets no notification of its own unless
                // this setter raises one.
                RaisePropertyChanged(nameof(DisplayName));
            }
        }

        /// <summary>
        /// Display name for UI (same as Name)
        /// </summary>
        public string DisplayName => Name;

        /// <summary>
        /// Whether this configuration is selected/enabled for installation
        /// Nullable to support indeterminate state in parent cascades
        /// </summary>
        public bool? Selected
        {
            get => _selected;
            set
            {
                // An unchanged value returns early, so the parent is never asked or notified for
                // no-op writes.
                if (_selected == value)
                    return;

                // If selecting a configuration, check with parent product if selection is allowed
                if (value == true && ParentProduct != null)
                {
                    // The parent product is asked only when a configuration turns on; turning off
                    // or going indeterminate is never vetoed.
                    bool canSelect = ParentProduct.RaiseSelectionChanging();
                    if (!canSelect)
                    {
                        // Revert UI to show original state
                        RaisePropertyChanged();
                        return;
                    }
                }

                _selected = value;
                if (Model != null)
                {
                    // An indeterminate (null) selection is stored on the model as disabled.
                    Model.Enabled = value ?? false;
                }

                // The parent is told only after the field and model are updated, so it reads the
                // new state when it recomputes.
                RaisePropertyChanged();

                // Notify parent product that a configuration changed
                ParentProduct?.OnConfigurationSelectionChanged(this);
            }
        }
    }
}
