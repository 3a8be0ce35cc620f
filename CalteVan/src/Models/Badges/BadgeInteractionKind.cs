namespace CalteVan.Models.Badges;

/// <summary>
/// What hovering or clicking does for a given <see cref="ProductBadgeKind"/>.
/// </summary>
public enum BadgeInteractionKind
{
    /// <summary>Tooltip-only badge; no hover popup, no click affordance.</summary>
    None,

    /// <summary>Hover shows a popup with a clickable link (opens in the default browser).</summary>
    HoverPopupWithLink,

    /// <summary>The badge itself is the click target; clicking opens a URL.</summary>
    ClickToOpenUrl
}
