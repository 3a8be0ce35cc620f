using System;
using AlroRex.Services.ProductTree;
using TordeNia;

namespace CalteVan.Services
{
    /// <summary>
    /// How the context-menu actions read and edit right-click options. An action reads the options
    /// in force for its node (the pending edits of the session first, then the settings, then the
    /// parent levels, as the context's resolver orders them) and writes its change as a pending edit
    /// of the session (the context's overlay), which the tab saves with Apply. Without a resolver
    /// or overlay in the context, the node's own options are read and edited.
    /// Overlay keys: "AllVendors", the vendor's name, the product id ("D" form), or the product and
    /// configuration ids (ConfigurationOverlayScopeKey).
    /// </summary>
    public partial class ProductTreeContextMenuService
    {
        private const string AllVendorsScopeKey = "AllVendors";

        private static RightClickOptions ResolveAllVendorsRco(AllVendors allVendors, ContextMenuActionContext context)
        {
            return context.Resolver?.ResolveForAllVendors(context.ProductType, context.TenantId)
                ?? context.GetRightClickOptions?.Invoke(allVendors)
                ?? allVendors.DefaultRightClickOptions;
        }

        private static RightClickOptions ResolveVendorRco(Vendor vendor, ContextMenuActionContext context)
        {
            return context.Resolver?.ResolveForVendor(context.ProductType, context.TenantId, vendor.Name, vendor.VendorId)
                ?? context.GetRightClickOptions?.Invoke(vendor)
                ?? vendor.DefaultRightClickOptions;
        }

        private static RightClickOptions ResolveProductRco(Product product, ContextMenuActionContext context)
        {
            if (context.Resolver != null && product.ProductId.HasValue)
            {
                return context.Resolver.ResolveForProduct(
                    context.ProductType, context.TenantId, product.ProductId.Value, product.VendorName,
                    product.McpDefaultEnabled, product.VendorId);
            }

            return context.GetRightClickOptions?.Invoke(product) ?? product.RightClickOptions;
        }

        private static RightClickOptions ResolveConfigurationRco(Product product, ProductConfiguration configuration, ContextMenuActionContext context)
        {
            if (context.Overlay != null && product.ProductId.HasValue
                && context.Overlay.TryGet(context.ProductType, context.TenantId,
                    ConfigurationOverlayScopeKey.Encode(product.ProductId.Value, configuration.ConfigId), out var pending)
                && pending != null)
            {
                return pending;
            }

            return configuration.RightClickOptions;
        }

        private static void WriteAllVendorsOverlay(AllVendors allVendors, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            Write(ResolveAllVendorsRco(allVendors, context), AllVendorsScopeKey, context, edit, rco => allVendors.DefaultRightClickOptions = rco);
        }

        private static void WriteVendorOverlay(Vendor vendor, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            Write(ResolveVendorRco(vendor, context), vendor.Name, context, edit, rco => vendor.DefaultRightClickOptions = rco);
        }

        private static void WriteProductOverlay(Product product, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            Write(ResolveProductRco(product, context), product.ProductId?.ToString("D"), context, edit, rco => product.RightClickOptions = rco);
        }

        private static void WriteConfigurationOverlay(Product product, ProductConfiguration configuration, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            var scopeKey = product.ProductId.HasValue ? ConfigurationOverlayScopeKey.Encode(product.ProductId.Value, configuration.ConfigId) : null;
            Write(ResolveConfigurationRco(product, configuration, context), scopeKey, context, edit, rco => configuration.RightClickOptions = rco);
        }

        /// <summary>Writes the edit only when it changes the options in force; returns whether it did.</summary>
        private static bool WriteProductOverlayIfChanged(Product product, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            var current = ResolveProductRco(product, context);
            var edited = current.Clone();
            edit(edited);
            if (edited.Equals(current))
                return false;

            WriteProductOverlay(product, context, edit);
            return true;
        }

        /// <summary>Writes the edit only when it changes the configuration's options; returns whether it did.</summary>
        private static bool WriteConfigurationOverlayIfChanged(Product product, ProductConfiguration configuration, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            var current = ResolveConfigurationRco(product, configuration, context);
            var edited = current.Clone();
            edit(edited);
            if (edited.Equals(current))
                return false;

            WriteConfigurationOverlay(product, configuration, context, edit);
            return true;
        }

        /// <summary>
        /// Applies the edit to a copy of the options in force and keeps it as the session's pending
        /// edit (or, without an overlay, as the node's own options); the context then has changes.
        /// </summary>
        private static void Write(RightClickOptions current, string scopeKey, ContextMenuActionContext context, Action<RightClickOptions> edit, Action<RightClickOptions> storeOnNode)
        {
            var edited = current.Clone();
            edit(edited);

            if (context.Overlay != null && !string.IsNullOrEmpty(scopeKey))
                context.Overlay.Set(context.ProductType, context.TenantId, scopeKey, edited);
            else
                storeOnNode(edited);

            context.HasChanges = true;
        }
    }
}
