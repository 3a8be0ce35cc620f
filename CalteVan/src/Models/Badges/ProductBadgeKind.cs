namespace CalteVan.Models.Badges;

/// <summary>
/// Every concrete badge kind the product tree can render. A given info-bar slot resolves
/// to one of these; see
/// CalteVan.ViewModel.ProductTree.ProductTreeviewControlViewModel.ProductBadgeKeys
/// plus the matching entry in
/// CalteVan.Services.Badges.ProductBadgeRegistry.Default.
/// </summary>
public enum ProductBadgeKind
{
    /// <summary>Software Update Group (SUG) / Managed Content Placeholder (MCP) product.</summary>
    Mcp,

    /// <summary>Consumes external content (custom folder, WSUS, ConfigMgr) outside RallaTix_RC.</summary>
    ManualDownload,

    /// <summary>Coexistence product that shares a base; independently configurable but content-shared.</summary>
    Coexists,

    /// <summary>Currently listed in the public catalog.</summary>
    InPublicCatalog,

    /// <summary>Has declared dependency products that ship alongside it.</summary>
    Dependencies,

    /// <summary>Warranty / HUP / version-support window has expired. Click opens the disclaimer FAQ.</summary>
    Expired,

    /// <summary>
    /// Product whose cloud content is not available.
    /// </summary>
    MissingCloudContent
}
