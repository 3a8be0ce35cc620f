using System;
using System.Collections.Generic;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using static PelbeFen.Enums;
using TordeNia.Intune;
using CalteVan.ViewModel.ProductTree;

namespace CalteVan.Services;

/// <summary>
/// Provides context menu items and actions for product tree nodes.
/// </summary>
public interface IProductTreeContextMenuFactory
{
    #region Events

    /// <summary>
    /// Event raised when a context menu action is requested by the user.
    /// Maintains backwards compatibility with existing code-behind event handlers.
    /// </summary>
    event EventHandler<ContextMenuActionEventArgs> ActionRequested;

    #endregion Events

    #region Properties

    /// <summary>
    /// Gets the list of context menu items to display.
    /// </summary>
    IReadOnlyList<ProductTreeContextMenuItemViewModel> MenuItems { get; }

    #endregion Properties

    #region Methods

    /// <summary>
    /// Builds the context menu based on the selected item and node state.
    /// </summary>
    /// <param name="selectedItem">The currently selected product or tree node.</param>
    /// <param name="isNodeChecked">Whether the node is checked (for selective sync).</param>
    /// <param name="productTarget">The target platform (WSUS, ConfigMgr, Intune).</param>
    /// <param name="productType">The product type (SecurityUpdateProduct, SystemCenterUpdatesPublisher, etc.).</param>
    /// <param name="packageSource">The package source (Local, Remote, External, Subscription).</param>
    /// <param name="tenant">The current Intune tenant, if applicable.</param>
    /// <param name="resolver">
    /// Resolver used when <paramref name="allowMultipleConfigurations"/> is
    /// <see langword="true"/> to compute per-coexistence-product RCOs from the
    /// product-specific REG hive. Required whenever the caller opts in; ignored
    /// otherwise.
    /// </param>
    /// <param name="overlay">
    /// Optional in-memory overlay of dirty RCOs not yet committed to
    /// <c>SettingsEngine</c>. When the same coexistence product appears with an
    /// edited RCO in the working tree, the overlay entry is displayed instead of
    /// the stored value. <see langword="null"/> behaves as an empty overlay.
    /// </param>
    /// <param name="allowMultipleConfigurations">When <see langword="true"/>, append a per-
    /// coexistence-product configuration subsection (display name, status indicator and
    /// gear icon) under the parent node for each eligible coexistence product, letting the
    /// admin manage each instance's configuration independently.</param>
    void BuildContextMenu(
        object selectedItem,
        bool isNodeChecked,
        SupportedProductTarget productTarget,
        ProductType productType,
        PackageSource packageSource,
        Tenant tenant,
        IRightClickOptionsResolver resolver,
        PendingRightClickOptionsOverlay overlay,
        bool allowMultipleConfigurations = false);

    /// <summary>
    /// Updates menu item visibility based on product target.
    /// </summary>
    void UpdateVisibilityForProductTarget(SupportedProductTarget productTarget);

    /// <summary>
    /// Executes the action for the specified menu item.
    /// </summary>
    void ExecuteAction(ProductTreeContextMenuAction action);

    /// <summary>
    /// Gets a menu item by its action.
    /// </summary>
    ProductTreeContextMenuItemViewModel GetMenuItem(ProductTreeContextMenuAction action);

    /// <summary>
    /// Sets the enabled state of a menu item.
    /// </summary>
    void SetEnabled(ProductTreeContextMenuAction action, bool isEnabled);

    /// <summary>
    /// Sets the visibility state of a menu item.
    /// </summary>
    void SetVisible(ProductTreeContextMenuAction action, bool isVisible);

    /// <summary>
    /// Sets the checked state of a menu item.
    /// </summary>
    void SetChecked(ProductTreeContextMenuAction action, bool isChecked);

    #endregion Methods
}
