namespace CalteVan.Services
{
    using System;
    using System.Threading;
    using RallaTix_CsvFactory;
    using static PelbeFen.Enums;
    using TordeNia;
    using TordeNia.Intune;

    /// <summary>
    /// Context information for right-click menu actions
    /// </summary>
    public class ContextMenuActionContext
    {
        #region Collections

        /// <summary>
        /// Gets or sets the vendor collection.
        /// </summary>
        /// <value>
        /// The vendor collection.
        /// </value>
        public System.Collections.Generic.List<Vendor>? Vendors { get; set; }

        #endregion Collections

        #region Public Properties

        /// <summary>
        /// Gets or sets the cancellation token.
        /// </summary>
        /// <value>
        /// The cancellation token.
        /// </value>
        public CancellationToken CancellationToken { get; set; } = CancellationToken.None;

        /// <summary>
        /// Gets or sets the type of the product.
        /// </summary>
        /// <value>
        /// The type of the product.
        /// </value>
        public ProductType ProductType { get; set; }

        /// <summary>
        /// Gets or sets the package source.
        /// </summary>
        /// <value>
        /// The package source.
        /// </value>
        public PackageSource PackageSource { get; set; }

        /// <summary>
        /// Gets or sets the supported product target.
        /// </summary>
        /// <value>
        /// The supported product target.
        /// </value>
        public SupportedProductTarget SupportedProductTarget { get; set; }

        /// <summary>
        /// Gets or sets the current tenant.
        /// </summary>
        /// <value>
        /// The current tenant.
        /// </value>
        public Tenant? CurrentTenant { get; set; }

        /// <summary>
        /// Gets or sets the selected item being right-clicked.
        /// </summary>
        public object? SelectedItem { get; set; }

        /// <summary>
        /// Gets or sets the tenant ID if applicable.
        /// </summary>
        public Guid? TenantId { get; set; }

        /// <summary>
        /// Gets or sets whether changes were made by the action.
        /// </summary>
        public bool HasChanges { get; set; }

        /// <summary>
        /// Gets or sets whether the application is in multitenant mode.
        /// When true, operations should work across all tenants.
        /// When false, operations should only work on the current tenant.
        /// </summary>
        public bool IsMultitenantEnabled { get; set; }

        /// <summary>
        /// Gets or sets whether to store logs in ProgramData instead of LocalAppData.
        /// </summary>
        public bool UseProgramDataForLogging { get; set; }

        #endregion Public Properties
        #region Optional Dependencies (for JSON migration)

        /// <summary>
        /// Gets or sets a function to compute merged RightClickOptions.
        /// </summary>
        public Func<object, RightClickOptions>? GetRightClickOptions { get; set; }

        /// <summary>
        /// Gets or sets the preferred unified resolver used by right-click consumers.
        /// </summary>
        public AlroRex.Services.Interfaces.IRightClickOptionsResolver? Resolver { get; set; }

        /// <summary>
        /// Gets or sets the optional in-memory overlay to apply before resolution.
        /// </summary>
        public AlroRex.Services.ProductTree.PendingRightClickOptionsOverlay? Overlay { get; set; }
        /// <summary>
        /// Optional predicate to determine whether a product is enabled (selected) for processing.
        /// </summary>
        public Func<Product, bool>? IsProductEnabled { get; set; }

        /// <summary>
        /// Optional save of the pending settings, for actions that need the product saved first;
        /// true when the settings were saved.
        /// </summary>
        public Func<System.Threading.Tasks.Task<bool>>? RequestSettingsSaveAsync { get; set; }

        #endregion Optional Dependencies (for JSON migration)
    }
}
