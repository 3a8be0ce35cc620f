using AlroRex.Cloud.Api.Settings;
using static PelbeFen.Enums;
using TordeNia;
using System;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Lookup order is product id first, then vendor, then the all-vendors entry, with tenant entries
/// overriding global ones.
/// </summary>
public interface IRightClickOptionsResolver
{
    /// <summary>
    /// Resolves the effective <see cref="RightClickOptions"/> object for the specified <paramref name="productId"/>.
    /// </summary>
    /// <param name="productType">Specifies the product type of the catalog to use.</param>
    /// <param name="tenantId">Optional tenant identifier that overrides the options for specific tenants.</param>
    /// <param name="productId">The catalog unique identifier of the product to resolve options for (highest priority).</param>
    /// <param name="vendorName">The vendor name associated with the product, used as a fallback for resolving options (medium priority).</param>
    /// <param name="mcpDefaultEnabled">Fallback value for <see cref="RightClickOptions.McpDefaultEnabled"/> used when no settings entry exists on any precedence level.
    /// Intended for new selections where callers derive the default from <c>Settings.UseMcp</c>. Has no effect when any settings entry resolves for the product.
    /// Defaults to <see langword="false"/>.</param>
    /// <param name="vendorId">Optional vendor identifier associated with the product.</param>
    /// <returns>A <see cref="RightClickOptions"/> instance containing the resolved settings for the specified product.</returns>
    RightClickOptions ResolveForProduct(ProductType productType, Guid? tenantId, Guid productId, string vendorName, bool mcpDefaultEnabled = false, Guid? vendorId = null);

    /// <summary>
    /// Creates and gets the settings object containing right-click options for the specified vendor.
    /// </summary>
    /// <param name="productType">Specifies the product type of the catalog to use.</param>
    /// <param name="tenantId">Optional tenant identifier that overrides the options for specific tenants.</param>
    /// <param name="vendorName">The vendor name to obtain the right-click options settings for.</param>
    /// <param name="vendorId">Optional vendor identifier of the vendor.</param>
    /// <returns>A RightClickOptions object containing the right-click options for the specified vendor.</returns>
    RightClickOptions ResolveForVendor(ProductType productType, Guid? tenantId, string vendorName, Guid? vendorId = null);

    /// <summary>
    /// Builds a synthetic floor for a <b>brand-new</b> product selection so the first
    /// save lands a <c>ScopeRule.Product</c> entry (or aligns with the resolved
    /// parent).
    /// </summary>
    /// <param name="productType">Specifies the product type of the catalog to use.</param>
    /// <param name="tenantId">Optional tenant identifier; matches the caller's current scope.</param>
    /// <param name="vendorName">Vendor name used to walk the vendor hierarchy.</param>
    /// <param name="mcpDefaultEnabled">Seeds <see cref="RightClickOptions.McpDefaultEnabled"/> on the resulting floor. Callers derive this from <c>Settings.UseMcp</c>. Defaults to <see langword="false"/>.</param>
    /// <param name="vendorId">Optional vendor identifier of the vendor.</param>
    /// <param name="excludedFromAutoEnroll">Whether the new selection is excluded from automatic enrollment.</param>
    /// <returns>A <see cref="RightClickOptions"/> floor for the new configuration.</returns>
    RightClickOptions ResolveFloorForNewConfiguration(ProductType productType, Guid? tenantId, string vendorName, bool mcpDefaultEnabled = false, Guid? vendorId = null, bool excludedFromAutoEnroll = false);

    /// <summary>
    /// Resolves the effective <see cref="RightClickOptions"/> object for all vendors.
    /// <para>
    /// See method: <see cref="ResolveForVendor"/> to resolve options for a single specified vendor instead.
    /// </para>
    /// </summary>
    /// <param name="productType">Specifies the product type of the catalog to use.</param>
    /// <param name="tenantId">Optional tenant identifier that overrides the options for specific tenants.</param>
    /// <returns>A RightClickOptions object containing the right-click options for all vendors.</returns>
    RightClickOptions ResolveForAllVendors(ProductType productType, Guid? tenantId);

    /// <summary>
    /// Computes the MCP master toggle floor (parent of the "Managed Client Provisioner" sub-category) for a vendor,
    /// honouring only the vendor-level entry — never any product-level overlay.
    /// </summary>
    /// <remarks>
    /// Used by the UI Right Click Options dialog to render the master toggle's floor. The UI
    /// does not persist this resolution.
    /// </remarks>
    /// <param name="productType">Specifies the product type of the catalog to use.</param>
    /// <param name="tenantId">Optional tenant identifier that overrides the options for specific tenants.</param>
    /// <param name="vendorName">The vendor name to compute the MCP floor for.</param>
    /// <param name="vendorId">Optional vendor identifier of the vendor.</param>
    /// <returns>
    /// A <see cref="RightClickOptions"/> instance containing the vendor's MCP floor.
    /// </returns>
    RightClickOptions ResolveVendorMcpFloor(ProductType productType, Guid? tenantId, string vendorName, Guid? vendorId = null);
}
