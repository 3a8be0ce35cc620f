/*
 * Immutable event arguments that carry a product tree context menu action together with the
 * selected item and its product target, product type, package source and optional tenant id.
 */
using System;
using static PelbeFen.Enums;
using CalteVan.ViewModel.ProductTree;

namespace CalteVan.Services
{
    public class ContextMenuActionEventArgs : EventArgs
    {
        /// <summary>
        /// The constructor stores each argument as given, with no null or range checks. Every
        /// property is get-only, so the values are fixed once the object is built.
        /// </summary>
        public ContextMenuActionEventArgs(
            ProductTreeContextMenuAction action,
            object selectedItem,
            SupportedProductTarget productTarget,
            ProductType productType,
            PackageSource packageSource,
            Guid? tenantId)
        {
            Action = action;
            SelectedItem = selectedItem;
            ProductTarget = productTarget;
            ProductType = productType;
            PackageSource = packageSource;
            TenantId = tenantId;
        }

        public ProductTreeContextMenuAction Action { get; }
        public object SelectedItem { get; }
        public SupportedProductTarget ProductTarget { get; }
        public ProductType ProductType { get; }
        public PackageSource PackageSource { get; }
        public Guid? TenantId { get; }
    }
}
