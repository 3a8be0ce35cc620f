using System;

namespace CalteVan.Models.Badges
{
    /// <summary>
    /// View model for a single badge rendered on a product card.
    /// </summary>
    public sealed class ProductBadge
    {
        /// <summary>
        /// Stable identifier for the badge (e.g. "Mcp", "ManualDownload").
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Classification of the badge kind so consumers can route by priority / behavior.
        /// </summary>
        public ProductBadgeKind Kind { get; set; }

        /// <summary>
        /// Resource key for the badge glyph inside <c>BadgeTemplates.xaml</c>.
        /// </summary>
        public string IconResourceKey { get; set; }

        /// <summary>
        /// Resource key for the badge's per-glyph style override.
        /// </summary>
        public string StyleResourceKey { get; set; }

        /// <summary>
        /// Tooltip text shown on hover (and used as the fallback accessible description).
        /// </summary>
        public string TooltipText { get; set; }

        /// <summary>
        /// Optional override for the AutomationProperties.Name. Falls back to <see cref="TooltipText"/> when null.
        /// </summary>
        public string AutomationName { get; set; }

        /// <summary>
        /// Order the badge is rendered in, lower first. Catalog assigns these so design ordering is preserved
        /// if rules are reordered.
        /// </summary>
        public int SortOrder { get; set; }

        /// <summary>
        /// Defines how the badge is interacted with (e.g. None, HoverPopupWithLink or ClickToOpenUrl).
        /// </summary>
        public BadgeInteractionKind Interaction { get; set; }

        /// <summary>
        /// Optional uri surfaced as navigation content for badges that display a hyperlink.
        /// </summary>
        public Uri LinkUri { get; set; }
    }
}
