using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;
using TordeNia;
using CalteVan.Models.Badges;
using static TordeNia.Product;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Wraps a Product for the selection tree. Selection writes through to Model.Enabled and asks
    /// the vendor to recompute its check state; configuration children are filtered through the
    /// vendor's advanced filter.
    /// </summary>
    public class ProductWrapper : ModelWrapper<Product>
    {
        private bool _expanded;
        private bool? _selected;

        // Suffix appended to the product name when the editor intends Metadata-Only or Full Content.
        public const string MetadataSuffix = "Metadata";
        public const string FullContentSuffix = "Full Content";

        // Lazily created the first time the configurations view is requested. Holding a reference lets us
        // ask the view to refresh itself when a child configuration changes.
        private ICollectionView? _configurationsView;

        // Tracks the editor intent (Metadata / Full Content) for this product; null when no suffix applies.
        // Mutated via SetMetadataOnlyState(), which also refreshes DisplayName.
        private bool? _metadataOnlyState;
        public bool? MetadataOnlyState => _metadataOnlyState;

        /// <summary>
        /// Updates the editor-facing Metadata / Full Content intent for this product and raises
        /// PropertyChanged for both <see cref="MetadataOnlyState"/> and <see cref="DisplayName"/> so the
        /// label preview and any host bindings refresh. Setting to <c>null</c> clears the suffix entirely
        /// (label renders without parentheses).
        /// </summary>
        public void SetMetadataOnlyState(bool? metadataOnly)
        {
            // An unchanged state returns early, so setting the same value raises nothing.
            if (_metadataOnlyState == metadataOnly) return;
            _metadataOnlyState = metadataOnly;
            RaisePropertyChanged(nameof(MetadataOnlyState));
            RaisePropertyChanged(nameof(DisplayName));
        }

        /// <summary>
        /// The human-readable label for this wrapper, with the editor's Metadata / Full Content suffix
        /// applied when <see cref="MetadataOnlyState"/> has one. When the suffix is present it is wrapped
        /// in parentheses; when the state is null the bare <see cref="Name"/> is returned.
        /// </summary>
        public string DisplayName
        {
            get
            {
                if (_metadataOnlyState is null)
                {
                    return Name;
                }

                // Example: Name "Foo" gives "Foo (Metadata)" for true and "Foo (Full Content)" for
                // false.
                string suffix = _metadataOnlyState == true ? MetadataSuffix : FullContentSuffix;
                return $"{Name} ({suffix})";
            }
        }

        // Configuration variants belonging to this product. Always materialized so the UI bindings have
        // something to look at; it stays empty unless multiple configurations are allowed.
        public ObservableCollection<ProductConfigurationWrapper> Configurations { get; }

        // Default view over Configurations, lazily built on first access. Its filter defers to the vendor's
        // advanced filter so child rows that don't match are hidden without mutating the collection.
        public ICollectionView ConfigurationsView => EnsureConfigurationsView();

        /// <summary>
        /// Stands up the product wrapper. When <paramref name="allowMultipleConfigurations"/> is true and
        /// the model carries additional configurations, this wrapper exposes each as a child wrapper.
        /// </summary>
        public ProductWrapper(Product model, VendorWrapper vendor, bool selected, bool allowMultipleConfigurations = false) : base(model)
        {
            // Vendor must be set before Selected, because SetIsSelected calls
            // Vendor.VerifyCheckState.
            Vendor = vendor;
            // _selected starts null, so even false passes the equality check and Model.Enabled is
            // written here. No SelectionChanging handler can be attached yet, so this selection
            // cannot be cancelled.
            Selected = selected;

            Configurations = new ObservableCollection<ProductConfigurationWrapper>();
            // Without the flag, Configurations stays empty even when the model carries additional
            // configurations.
            if (allowMultipleConfigurations && model != null)
            {
                if (model.AdditionalConfigurations?.Count > 0)
                {
                    foreach (ProductConfiguration? configuration in model.AdditionalConfigurations)
                    {
                        Configurations.Add(new ProductConfigurationWrapper(configuration, this));
                    }
                }
            }
        }

        public string? ExcludeRule
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }

        public bool Expanded
        {
            get => _expanded;
            set => SetProperty(ref _expanded, value);
        }

        public string? IncludeRule
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }

        public string Name
        {
            get => GetValue<string?>()!;
            set
            {
                // Ordinal comparison, so case-only edits also refresh DisplayName.
                var nameChanged = GetValue<string?>() != value;
                SetValue(value);
                if (nameChanged)
                {
                    RaisePropertyChanged(nameof(DisplayName));
                }
            }
        }

        public bool? Selected
        {
            get => _selected;
            set => SetIsSelected(value, true);
        }

        public VendorWrapper Vendor { get; set; } = null!;

        public Guid? ObjectId => Model?.ProductId;

        public string IconUrl
        {
            get
            {
                if (Model?.DisplayInfoCollection != null && Model.DisplayInfoCollection.Count > 0)
                {
                    var displayInfo = Model.DisplayInfoCollection[0];

                    // A custom localized icon wins over IconURL. Only the first display info entry
                    // is consulted.
                    if (!string.IsNullOrWhiteSpace(displayInfo.CustomLocalizedIcon))
                    {
                        return displayInfo.CustomLocalizedIcon;
                    }

                    return displayInfo.IconURL;
                }
                return string.Empty;
            }
        }

        public string Language => Model?.Language ?? string.Empty;
        public InstallerTypeOptions InstallerType => Model?.InstallerType ?? InstallerTypeOptions.Unknown;

        // Cached ExtractTags result for this wrapper, computed on first access.
        private IReadOnlyList<string>? _cachedTags;

        /// <summary>
        /// Computed once from Name, Language and InstallerType; a later Name change does not
        /// recompute it.
        /// </summary>
        public IReadOnlyList<string> Tags => _cachedTags ?? (_cachedTags = CalteVan.ViewModel.Settings.Tabs.ProductGroupViewModel.ExtractTags(Name, Language, InstallerType));

        /// <summary>
        /// Resolved wrappers for the products this product depends on. Empty until
        /// <see cref="SetDependencies"/> is called or when the product has no dependencies.
        /// </summary>
        public IReadOnlyList<ProductWrapper> Dependencies { get; private set; } = Array.Empty<ProductWrapper>();

        public bool HasDependencies => Dependencies.Count > 0;

        internal void SetDependencies(IReadOnlyList<ProductWrapper> deps)
        {
            // Null counts as no dependencies. Badges are invalidated because the cached set was
            // evaluated against the previous list.
            Dependencies = deps ?? Array.Empty<ProductWrapper>();
            RaisePropertyChanged(nameof(Dependencies));
            RaisePropertyChanged(nameof(HasDependencies));
            InvalidateBadges();
        }

        private string? _cachedIconPath;
        public string? CachedIconPath
        {
            get => _cachedIconPath;
            set
            {
                if (_cachedIconPath != value)
                {
                    _cachedIconPath = value;
                    RaisePropertyChanged(nameof(CachedIconPath));
                }
            }
        }

        public bool RequiresManualDownload => Model?.RequiresManualDownload ?? false;

        public bool McpDefaultEnabled => Model?.McpDefaultEnabled ?? false;

        public bool Coexists => Model?.Coexists ?? false;

        // Forwarders for data fields on the underlying Product model, re-exposed on the wrapper so
        // wrapper-side consumers don't have to reach through Model.
        public bool IsExpired => Model?.IsExpired ?? false;

        public bool InPublicCatalog => Model?.InPublicCatalog ?? false;

        public bool HasMissingCloudContent => Model?.HasMissingCloudContent ?? false;

        /// <summary>
        /// True when the product has been excluded from auto-enrollment. Always false for products whose
        /// <see cref="Product.RightClickOptions"/> is null.
        /// </summary>
        public bool IsExcludedFromAutoEnroll => Model?.RightClickOptions?.ExcludedFromAutoEnroll ?? false;

        /// <summary>
        /// Raises the change notification for <see cref="IsExcludedFromAutoEnroll"/>.
        /// </summary>
        public void NotifyExcludedFromAutoEnrollChanged()
        {
            RaisePropertyChanged(nameof(IsExcludedFromAutoEnroll));
        }

        private IReadOnlyList<ProductBadge>? _badgesCache;

        /// <summary>
        /// Badges to display on this product, evaluated lazily and cached. The cache is invalidated
        /// via <see cref="InvalidateBadges"/>, e.g. when <see cref="Dependencies"/> is reassigned.
        /// </summary>
        public IReadOnlyList<ProductBadge> Badges =>
            _badgesCache ?? (_badgesCache = CalteVan.Models.Badges.ProductBadgeCatalog.Evaluate(this));

        public void InvalidateBadges()
        {
            _badgesCache = null;
            RaisePropertyChanged(nameof(Badges));
        }

        /// <summary>
        /// Forwards the change notification for <see cref="IsExpired"/> and invalidates the badge cache.
        /// </summary>
        public void NotifyIsExpiredChanged()
        {
            // Changes on the model are not observed, so whoever changes IsExpired on the model
            // must call this for bindings and badges to update. The same applies to the two
            // methods below.
            RaisePropertyChanged(nameof(IsExpired));
            InvalidateBadges();
        }

        /// <summary>
        /// Forwards the change notification for <see cref="InPublicCatalog"/> and invalidates the badge cache.
        /// </summary>
        public void NotifyInPublicCatalogChanged()
        {
            RaisePropertyChanged(nameof(InPublicCatalog));
            InvalidateBadges();
        }

        /// <summary>
        /// Forwards the change notification for <see cref="HasMissingCloudContent"/> and invalidates the badge cache.
        /// </summary>
        public void NotifyHasMissingCloudContentChanged()
        {
            RaisePropertyChanged(nameof(HasMissingCloudContent));
            InvalidateBadges();
        }

        // True while SetIsSelected raises the "Selected" notification for a cancelled selection, so
        // listeners can tell a cancelled selection apart from a real change.
        internal bool NotifyingCanceledSelection { get; private set; }

        // When true, SetIsSelected does not raise the "Selected" notification.
        internal bool SuppressSelectedNotification;

        // When true, SelectionChanging is not raised and selection always proceeds.
        internal bool SuppressSelectionChanging;

        // Raised before the wrapper is selected; cancelling the args keeps the previous state.
        public event EventHandler<ProductSelectionChangingEventArgs>? SelectionChanging;

        /// <summary>
        /// Raises <see cref="SelectionChanging"/> with a fresh cancellable args payload when the wrapper has a
        /// bound <see cref="ProductWrapper.Model"/> and selection is not suppressed. Returns false when the
        /// args were cancelled; returns true when there is no model or the event is suppressed.
        /// </summary>
        internal bool RaiseSelectionChanging()
        {
            // With no model or with the event suppressed, selection is always allowed.
            if (Model == null || SuppressSelectionChanging) return true;
            var args = new ProductSelectionChangingEventArgs(Model);
            SelectionChanging?.Invoke(this, args);
            // All handlers share one args object, so a later handler can reset a Cancel set by an
            // earlier one.
            return !args.Cancel;
        }

        public void SetIsSelected(bool? value, bool updateParent)
        {
            if (_selected == value) return;

            // A cancelled selection keeps the old state; the notification still fires so the view reverts.
            if (value == true && !RaiseSelectionChanging())
            {
                // Only a change to true can be cancelled; false and null always proceed.
                if (!SuppressSelectedNotification)
                {
                    // The flag is cleared in finally so that an exception thrown by a listener
                    // cannot leave it set.
                    NotifyingCanceledSelection = true;
                    try
                    {
                        RaisePropertyChanged(nameof(Selected));
                    }
                    finally
                    {
                        NotifyingCanceledSelection = false;
                    }
                }
                return;
            }

            _selected = value;
            if (Model != null)
            {
                // Both null (indeterminate) and false disable the model.
                Model.Enabled = value == true;

                // Selecting the product clears its exclusion from auto-enrollment.
                if (value == true && (Model.RightClickOptions?.ExcludedFromAutoEnroll ?? false))
                {
                    // The condition above guarantees RightClickOptions is non-null here.
                    Model.RightClickOptions!.ExcludedFromAutoEnroll = false;
                    NotifyExcludedFromAutoEnrollChanged();
                }
            }
            // With updateParent false, the vendor's check state is not recomputed and the caller
            // is responsible for it.
            if (updateParent && Vendor != null)
            {
                Vendor.VerifyCheckState();
            }
            if (!SuppressSelectedNotification)
            {
                RaisePropertyChanged(nameof(Selected));
            }
        }

        /// <summary>
        /// Rebuilds the child configurations from the underlying model.
        /// Returns true when the set of configuration ids actually changed.
        /// </summary>
        public bool RefreshConfigurations(bool allowMultipleConfigurations)
        {
            // Ids are captured before Clear so the rebuilt list can be compared. SequenceEqual is
            // order-sensitive: [A, B] becoming [B, A] reports a change.
            List<Guid> previousIds = Configurations
                .Select(c => c.ConfigId)
                .ToList();

            // The old child wrappers are discarded; the new ones are built from the model's
            // current configurations.
            Configurations.Clear();
            if (allowMultipleConfigurations)
            {
                if (Model?.AdditionalConfigurations?.Count > 0)
                {
                    foreach (ProductConfiguration? configuration in Model.AdditionalConfigurations)
                    {
                        Configurations.Add(new ProductConfigurationWrapper(configuration, this));
                    }
                }
            }
            // HasConfigurations is computed, so it needs an explicit notification after the
            // rebuild.
            RaisePropertyChanged(nameof(HasConfigurations));
            return !previousIds.SequenceEqual(Configurations.Select(c => c.ConfigId));
        }

        /// <summary>
        /// Forces the configurations view to re-evaluate its filter, if it has been created.
        /// </summary>
        public void RefreshConfigurationsView()
        {
            // Does nothing if the view was never requested.
            _configurationsView?.Refresh();
        }

        private ICollectionView? EnsureConfigurationsView()
        {
            if (_configurationsView == null)
            {
                // This is the shared default view, so the filter applies to every binding that
                // uses the default view of Configurations.
                _configurationsView = CollectionViewSource.GetDefaultView(Configurations);
                _configurationsView.Filter = ConfigurationFilter;
            }
            return _configurationsView;
        }

        private bool ConfigurationFilter(object? obj)
        {
            if (obj == null) return false;

            var child = obj as ProductConfigurationWrapper;
            var scopedViewModel = Vendor?.AdvancedFilterViewModel;
            if (scopedViewModel == null)
            {
                // With no advanced filter view model, every configuration is shown.
                return true;
            }

            return scopedViewModel.ConfigurationMatchesFilters(
                Model,
                child?.Model,
                child?.Selected == true);
        }

        // Called when a child configuration's selection changes: refreshes the filtered view, updates the
        // advanced filter index and the vendor's check state, and notifies Configurations listeners.
        internal void OnConfigurationSelectionChanged(ProductConfigurationWrapper configuration)
        {
            // The view is refreshed first so the filter sees the new selection.
            RefreshConfigurationsView();

            if (Vendor != null)
            {
                if (ObjectId.HasValue)
                {
                    var afvm = Vendor.AdvancedFilterViewModel;
                    if (afvm?.FilterIndex != null)
                    {
                        // Both flags can be true at once. Example: product Selected true with all
                        // children unselected gives true and true. Product null with all children
                        // selected also gives true and true.
                        var anyChildSelected = Selected == true
                            || Configurations.Any(c => c.Selected == true);
                        var anyChildUnselected = Selected != true
                            || Configurations.Any(c => c.Selected != true);

                        afvm.FilterIndex.UpdateEnabled(ObjectId.Value, anyChildSelected, anyChildUnselected);
                    }
                }

                Vendor.VerifyCheckState();
            }

            // The collection instance has not changed; this notification makes bindings re-read
            // it.
            RaisePropertyChanged(nameof(Configurations));
        }

        /// <summary>
        /// True when this wrapper holds at least one child configuration.
        /// </summary>
        public bool HasConfigurations => Configurations.Count > 0;
    }
}
