/*
 * Picks the display template for each badge in a product card from the badge's kind. Each kind has
 * its own settable template property, which SelectTemplate returns as is for a ProductBadge item;
 * any other item, or a kind with no case, falls through to the base selector.
 */
using System.Windows;
using System.Windows.Controls;
using CalteVan.Models.Badges;

namespace CalteVan.View.Controls
{
    /// <summary>
    /// Data template selector for badge items inside a product card.
    /// Returns the matching template based on the badge's <see cref="ProductBadgeKind"/>.
    /// </summary>
    public class ProductBadgeTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Any of these may be left unset; SelectTemplate then returns null for that kind instead
        /// of falling back to the base selection.
        /// </summary>
        public DataTemplate McpTemplate { get; set; }
        public DataTemplate ManualDownloadTemplate { get; set; }
        public DataTemplate CoexistsTemplate { get; set; }
        public DataTemplate InPublicCatalogTemplate { get; set; }
        public DataTemplate DependenciesTemplate { get; set; }
        public DataTemplate ExpiredTemplate { get; set; }
        public DataTemplate MissingCloudContentTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item is ProductBadge badge)
            {
                // A Kind value with no case below exits the switch without returning and reaches
                // the base call.
                switch (badge.Kind)
                {
                    case ProductBadgeKind.Mcp:
                        return McpTemplate;
                    case ProductBadgeKind.ManualDownload:
                        return ManualDownloadTemplate;
                    case ProductBadgeKind.Coexists:
                        return CoexistsTemplate;
                    case ProductBadgeKind.InPublicCatalog:
                        return InPublicCatalogTemplate;
                    case ProductBadgeKind.Dependencies:
                        return DependenciesTemplate;
                    case ProductBadgeKind.Expired:
                        return ExpiredTemplate;
                    case ProductBadgeKind.MissingCloudContent:
                        return MissingCloudContentTemplate;
                }
            }

            // Reached for non-badge items, including null, and unlisted kinds; the base
            // DataTemplateSelector returns null.
            return base.SelectTemplate(item, container);
        }
    }
}
