using AlroRex.Helpers;
using AlroRex.Services.ProductTree;
using TordeNia.Dtos;
using static PelbeFen.Enums;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Runs as a hosted service, so callers should await the readiness methods below before reading
/// packages or supported products.
/// </summary>
public interface IPackageService : IHostedService
{
    /// <summary>
    /// Gets the most recent catalog validation result. Returns an empty result (not null) if no validation has been performed.
    /// </summary>
    CatalogValidationResultDto GetCatalogValidationResult();

    /// <summary>
    /// Marks specific products as having missing cloud content and clears the <see cref="Package.IsPatchable"/>
    /// flag on their packages so the sync engine skips them. Also triggers a re-publish of the selfservice
    /// catalog so the Self Service UI reflects the updated state.
    /// </summary>
    /// <param name="productIds">Product IDs that failed VELVEREN cloud enrichment during sync.</param>
    void MarkProductsWithMissingCloudContent(IReadOnlyCollection<Guid> productIds);

    /// <summary>
    /// Returns the product IDs currently flagged as having missing desktop-app store content.
    /// Used by the Console UI to badge these products and skip enrichment queries on lookup.
    /// </summary>
    IReadOnlyCollection<Guid> GetProductIdsWithMissingCloudContent();

    /// <summary>
    /// Gets the Package DTOs.
    /// </summary>
    /// <param name="productType">The type of product (Desktop or Intune)</param>
    /// <param name="vendorId">Optional vendor ID filter</param>
    /// <param name="productId">Optional product ID filter</param>
    /// <returns>A list of PackageDto objects</returns>
    List<PackageDto> GetPackageDtos(ProductType productType, string vendorId = null, string productId = null);

    /// <summary>
    /// Evaluates vulnerability data to create per-CVE packages.
    /// If <see cref="EvaluateAdrDto.SearchCve"/> is true, queries ADR catalog for CVE matches; otherwise uses <see cref="EvaluateAdrDto.CveIds"/>.
    /// </summary>
    /// <param name="evaluateAdr">DTO containing CVE IDs or flag to search ADR catalog, and product IDs to apply per-CVE packages to</param>
    /// <returns>A list of PackageDto objects representing per-CVE packages</returns>
    List<PackageDto> EvaluateAdr(EvaluateAdrDto evaluateAdr);

    /// <summary>
    /// An empty environment id selects the global catalog; a tenant key narrows the result to that
    /// environment.
    /// </summary>
    List<Package> GetPackages(ProductType productType, List<ProductFlags> productFlags, string environmentId = "");
    List<SelectiveSyncDisplay> GetSelectiveSyncProducts();
    List<Package> GetPackages(ProductType productType, string environmentId = "");
    List<Vendor> GetSupportedProducts(ProductType productType);
    /// <summary>
    /// Completes once the package catalog has loaded; cancellation ends the wait without loading
    /// anything.
    /// </summary>
    Task WaitForPackagesToBeReady(CancellationToken cancellationToken);
    Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken);
    /// <summary>
    /// Keyed by package id; each entry describes that package's place in its supersedence chain.
    /// </summary>
    Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo> GetSupersedenceChains();

    /// <summary>
    /// Gets a single package by its identifier.
    /// </summary>
    /// <param name="productType">The product type of the catalog to use.</param>
    /// <param name="packageId">The identifier of the package.</param>
    /// <param name="environmentId">Optional tenant/environment key.</param>
    /// <returns>The requested <see cref="Package"/>.</returns>
    Package RequestPackage(ProductType productType, Guid packageId, string environmentId = "");

    /// <summary>
    /// Returns a lightweight auto-manage comparison index for the requested product type.
    /// Reads cached per-package payloads; does not bind release JSON or async-backed lazy properties.
    /// </summary>
    /// <param name="productType">The product type to index.</param>
    /// <returns>A <see cref="ProductFilterIndex"/> containing one <see cref="ProductComparison"/> per package.</returns>
    ProductFilterIndex GetProductFilterIndex(ProductType productType);

    /// <summary>
    /// Environment-scoped variant of <see cref="GetProductFilterIndex(ProductType)"/>. Built from the tenant's
    /// patchable subset plus its own store-only catalog (e.g. Winget Apps); falls back to the global snapshot
    /// when no tenant store is loaded.
    /// </summary>
    /// <param name="productType">The product type to index.</param>
    /// <param name="environmentId">The tenant/environment key. Pass an empty or default value to keep the global behavior.</param>
    /// <returns>A <see cref="ProductFilterIndex"/> containing one <see cref="ProductComparison"/> per package.</returns>
    ProductFilterIndex GetProductFilterIndex(ProductType productType, string environmentId);

    /// <summary>
    /// Builds the filter index anew from the current package caches and product flags, once any
    /// running package processing has finished.
    /// </summary>
    Task RebuildProductFilterIndexAsync(CancellationToken cancellationToken);
}
