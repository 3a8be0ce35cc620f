using System;
using System.Collections.Generic;
using CalteVan.Wrapper;

namespace CalteVan.Models.Badges
{
    /// <summary>
    /// Central catalog of badges that the UI knows how to render, paired with the predicate that decides whether
    /// a given <see cref="ProductWrapper"/> should display each one. New badges are added here in a single place.
    /// </summary>
    public static class ProductBadgeCatalog
    {
        /// <summary>
        /// Standard badge used to inform that the Manage Conflicting Processes rule is recommended and will be
        /// turned on by default when this product is added.
        /// </summary>
        public static readonly ProductBadge McpBadge = new ProductBadge
        {
            Id = "Mcp",
            Kind = ProductBadgeKind.Mcp,
            IconResourceKey = "Icon_MCP",
            StyleResourceKey = "Icon_MCP_Global_Style",
            TooltipText = "Manage Conflicting Processes is recommended for this product",
            AutomationName = "Manage Conflicting Processes is recommended for this product",
            SortOrder = 10,
            Interaction = BadgeInteractionKind.None
        };

        /// <summary>
        /// Standard badge used to inform that this product requires a manual download.
        /// </summary>
        public static readonly ProductBadge ManualDownloadBadge = new ProductBadge
        {
            Id = "ManualDownload",
            Kind = ProductBadgeKind.ManualDownload,
            IconResourceKey = "Icon_Downloading_FullContent",
            StyleResourceKey = "Icon_Downloading_FullContent_Global_Style",
            TooltipText = "This product requires a manual download",
            AutomationName = "This product requires a manual download",
            SortOrder = 20,
            Interaction = BadgeInteractionKind.None
        };

        /// <summary>
        /// Standard badge used to inform that the product has deployments created through the Cloud portal.
        /// </summary>
        public static readonly ProductBadge CoexistsBadge = new ProductBadge
        {
            Id = "Coexists",
            Kind = ProductBadgeKind.Coexists,
            IconResourceKey = "Icon_VELVEREN-Cloud",
            StyleResourceKey = null,
            TooltipText = "This product has deployments created through the Cloud portal",
            AutomationName = "This product has deployments created through the Cloud portal",
            SortOrder = 30,
            Interaction = BadgeInteractionKind.None
        };

        /// <summary>
        /// Standard badge used to inform that the product is available in the curated Public Catalog.
        /// </summary>
        public static readonly ProductBadge InPublicCatalogBadge = new ProductBadge
        {
            Id = "InPublicCatalog",
            Kind = ProductBadgeKind.InPublicCatalog,
            IconResourceKey = "Icon_Catalog Products",
            StyleResourceKey = null,
            TooltipText = "This application is available in the curated Public Catalog",
            AutomationName = "This application is available in the curated Public Catalog",
            SortOrder = 40,
            Interaction = BadgeInteractionKind.None
        };

        /// <summary>
        /// Standard badge used to inform that this product requires dependencies.
        /// </summary>
        public static readonly ProductBadge DependenciesBadge = new ProductBadge
        {
            Id = "Dependencies",
            Kind = ProductBadgeKind.Dependencies,
            IconResourceKey = "Icon_Dependency",
            StyleResourceKey = "Icon_Dependency_Global_Style",
            TooltipText = "This product has dependencies",
            AutomationName = "This product has dependencies",
            SortOrder = 50,
            Interaction = BadgeInteractionKind.None
        };

        /// <summary>
        /// Standard badge used to inform that the product is End of Life (EOL). Hovering or clicking the badge icon
        /// opens a popup with a Hyperlink that navigates to the documentation page for additional information.
        /// </summary>
        public static readonly ProductBadge ExpiredBadge = new ProductBadge
        {
            Id = "Expired",
            Kind = ProductBadgeKind.Expired,
            IconResourceKey = "Icon_Expired",
            StyleResourceKey = "Icon_Expired_Global_Style",
            TooltipText = "Product is end of life or no longer vendor-supported and will be removed soon. For more information, click here.",
            AutomationName = "Product is end of life or no longer vendor-supported",
            SortOrder = 60,
            Interaction = BadgeInteractionKind.HoverPopupWithLink,
            LinkUri = new Uri("https://docs.example/ui-doc-product-eol")
        };

        /// <summary>
        /// Standard badge used to inform that this product's source file is missing from cloud storage.
        /// Double-clicking the badge opens the documentation page.
        /// </summary>
        public static readonly ProductBadge MissingCloudContentBadge = new ProductBadge
        {
            Id = "MissingCloudContent",
            Kind = ProductBadgeKind.MissingCloudContent,
            IconResourceKey = "Icon_error",
            StyleResourceKey = null,
            TooltipText = "This product's source file is missing from cloud storage, so it cannot be published or updated. Re-upload the installer for this app in the RallaTix cloud portal, then run a sync. Double-click this icon for more information.",
            AutomationName = "This product's source file is missing from cloud storage. Double-click for more information.",
            SortOrder = 70,
            Interaction = BadgeInteractionKind.ClickToOpenUrl,
            LinkUri = new Uri("https://docs.example/ui-doc-custom-file-missing")
        };

        /// <summary>
        /// Ordered list of rules pairing a <see cref="ProductWrapper"/> predicate with the <see cref="ProductBadge"/>
        /// it should display.
        /// </summary>
        public static readonly IReadOnlyList<(string Name, Func<ProductWrapper, bool> Predicate, ProductBadge Badge)> Rules =
            new (string, Func<ProductWrapper, bool>, ProductBadge)[]
            {
                ("McpDefaultEnabled", w => w is not null && w.McpDefaultEnabled, McpBadge),
                ("RequiresManualDownload", w => w is not null && w.RequiresManualDownload, ManualDownloadBadge),
                ("Coexists", w => w is not null && w.Coexists, CoexistsBadge),
                ("InPublicCatalog", w => w is not null && w.InPublicCatalog, InPublicCatalogBadge),
                ("HasDependencies", w => w is not null && w.HasDependencies, DependenciesBadge),
                ("IsExpired", w => w is not null && w.IsExpired, ExpiredBadge),
                ("HasMissingCloudContent", w => w is not null && w.HasMissingCloudContent, MissingCloudContentBadge),
            };

        /// <summary>
        /// Evaluates the catalog against <paramref name="wrapper"/> and returns the badges that should be displayed,
        /// in declaration order. Returns an empty list when the wrapper is <c>null</c> or no rule matches.
        /// </summary>
        public static IReadOnlyList<ProductBadge> Evaluate(ProductWrapper wrapper)
        {
            // A null wrapper gets a shared empty array rather than null, so callers can always
            // enumerate the result.
            if (wrapper is null)
            {
                return Array.Empty<ProductBadge>();
            }

            // The list is allocated only on the first match, so a product with no badges allocates
            // nothing and receives the shared empty array.
            List<ProductBadge> matched = null;
            // Rules are evaluated in declaration order, which matches ascending SortOrder from 10
            // to 70. Every matching rule contributes, so a wrapper with both HasDependencies and
            // IsExpired yields Dependencies (50) then Expired (60).
            for (int i = 0; i < Rules.Count; i++)
            {
                // Each predicate repeats the null check, so Rules stays usable when evaluated
                // outside this method.
                if (Rules[i].Predicate(wrapper))
                {
                    // The initial capacity is 4; a product matching more of the seven rules simply
                    // makes the list grow.
                    matched ??= new List<ProductBadge>(4);
                    // The static badge instance itself is added. Every card showing a badge shares
                    // one object, so setting a property on it affects all of them.
                    matched.Add(Rules[i].Badge);
                }
            }

            // The cast gives both operands of ?? the same type, so either the matched list or the
            // empty array can be returned.
            return matched ?? (IReadOnlyList<ProductBadge>)Array.Empty<ProductBadge>();
        }
    }
}
