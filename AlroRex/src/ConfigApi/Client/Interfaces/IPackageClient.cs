using TordeNia;
using TordeNia.Dtos;
using PelbeFen;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Reads packages and product data computed by the service.
/// </summary>
public interface IPackageClient
{
    /// <summary>
    /// Retrieves the supported vendors based on the specified product type.
    /// This method allows filtering supported vendors by product type.
    /// </summary>
    /// <param name="product">The product type to filter by</param>
    /// <returns>A <see cref="List{Vendor}"/> that correspond to the provided {Enums.ProductType}.</returns>
    Task<List<Vendor>> GetSupportedProducts(Enums.ProductType product);

    /// <summary>
    /// Retrieves the currently computed packages from the database.
    /// </summary>
    /// <param name="productType">The specific product type or all products</param>
    /// <param name="environmentId">The target environment when reading environment-scoped flags.</param>
    /// <returns>A <see cref="List{Package}"/> containing the available packages for the specified product type</returns>
    Task<List<Package>> GetPackages(Enums.ProductType productType, string environmentId = "");

    /// <summary>
    /// Retrieves all products that are selected for selective sync.
    /// </summary>
    /// <returns>A <see cref="List{SelectiveSyncDisplay}"/> containing the available packages in a flattened state for selective sync</returns>
    Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts();

    /// <summary>
    /// Retrieves the currently computed packages from the database with filter flags applied.
    /// </summary>
    /// <param name="productType">The specific product type or all products</param>
    /// <param name="productFlags">The target product-flag set to evaluate instead of the stored flags.</param>
    /// <param name="environmentId">The target environment when reading environment-scoped flags.</param>
    /// <returns>A <see cref="List{Package}"/> containing the available packages for the specified product type</returns>
    Task<List<Package>> GetPackages(Enums.ProductType productType, List<ProductFlags> productFlags, string environmentId = "");

    /// <summary>
    /// Retrieves all existing packages from the database.
    /// </summary>
    /// <param name="productType">The specific product type</param>
    /// <param name="vendorId">The vendor ID</param>
    /// <param name="productId">The product ID</param>
    /// <returns></returns>
    Task<List<PackageDto>> GetPackageDtos(Enums.ProductType productType, string vendorId = null, string productId = null);
    /// <summary>
    /// Evaluates the ADR request on the server and returns matching package DTOs.
    /// </summary>
    Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr);

    /// <summary>
    /// Waits until the server reports that packages are ready to be retrieved.
    /// </summary>
    /// <param name="cancellationToken">The cancellation token to control the wait operation.</param>
    Task WaitForPackagesToBeReady(CancellationToken cancellationToken);

    /// <summary>
    /// Waits until the server reports that supported products are ready to be retrieved.
    /// </summary>
    /// <param name="cancellationToken">The cancellation token to control the wait operation.</param>
    Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken);

    /// <summary>
    /// Gets information about supersedence chains for ConfigMgr duplicate filtering.
    /// This helps prevent keeping superseded applications alongside newer versions.
    /// </summary>
    /// <returns>Dictionary mapping GUIDs to their supersedence chain information</returns>
    Task<System.Collections.Generic.Dictionary<System.Guid, AlroRex.Helpers.ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains();

    /// <summary>
    /// Gets the formatted command line for a custom product by combining the base command line with the custom command line and install command.
    /// Uses the server's ModulePackage model to ensure consistency and automatic updates.
    /// </summary>
    /// <param name="productId">The GUID of the custom product</param>
    /// <returns>The formatted command line, or null if the product is not found or not a custom product</returns>
    Task<string> GetCustomProductCommandLine(string productId);

    /// <summary>
    /// Gets the formatted command line for a WinGet product using the WinGet-specific template
    /// and install-only command (uninstall and commands are not used for WinGet products).
    /// </summary>
    /// <param name="catalogProductId">Catalog product identifier (e.g., Microsoft.Teams)</param>
    /// <param name="categoryId">Category identifier (e.g., user or machine scope)</param>
    /// <returns>The formatted command line, or null if the product is not found or is not a WinGet product</returns>
    Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId);

    /// <summary>
    /// Returns all required product IDs where all assigned cloud content has already been removed.
    /// </summary>
    Task<List<Guid>> GetProductIdsWithMissingCloudContent();
}
