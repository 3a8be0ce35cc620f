using System.Windows;
using System.Windows.Controls;

namespace CalteVan.View.Controls
{
    /// <summary>
    /// Data template selector that picks the appropriate template for a product item.
    /// Returns <see cref="GroupHeaderTemplate"/> for multi-variant groups and
    /// <see cref="SingleCardTemplate"/> for single-variant groups.
    /// </summary>
    public class ProductCardTemplateSelector : DataTemplateSelector
    {
        public DataTemplate GroupHeaderTemplate { get; set; }
        public DataTemplate SingleCardTemplate { get; set; }
        public DataTemplate VariantRowTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Any other item type falls through to the base selector, which returns null so WPF
            // uses its default template lookup.
            if (item is CalteVan.ViewModel.Settings.Tabs.ProductGroupViewModel group)
            {
                // If the chosen template property was never set, this returns null as well.
                return group.HasMultipleVariants
                    ? GroupHeaderTemplate   // multi-variant: group header
                    : SingleCardTemplate;    // single-variant: normal card
            }

            return base.SelectTemplate(item, container);
        }
    }
}
