/*
 * Declares asynchronous package-catalog queries keyed by Enums.ProductType. They return supported
 * vendors, packages (optionally narrowed by ProductFlags and an environment ID), package DTOs,
 * supersedence chains, ADR evaluation results and product command lines. The two Wait methods take
 * a CancellationToken.
 */
using AlroRex.Helpers;
using TordeNia;
using TordeNia.Dtos;
using PelbeFen;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IPackageRepository
    {
        Task<List<Vendor>> GetSupportedProducts(Enums.ProductType product);
        Task<List<Package>> GetPackages(Enums.ProductType productType, string environmentId = "");
        Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts();
        /// <summary>
        /// environmentId defaults to an empty string in both GetPackages overloads. A second
        /// argument of type List&lt;ProductFlags&gt; binds here, while a string binds to the first
        /// overload.
        /// </summary>
        Task<List<Package>> GetPackages(Enums.ProductType productType, List<ProductFlags> productFlags, string environmentId = "");
        Task<List<PackageDto>> GetPackageDtos(Enums.ProductType productType, string? vendorId = null, string? productId = null);
        /// <summary>
        /// The result is nullable, so callers must tell null apart from an empty dictionary keyed
        /// by Guid.
        /// </summary>
        Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>?> GetSupersedenceChains();
        Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr);
        Task WaitForPackagesToBeReady(CancellationToken cancellationToken);
        Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken);
        Task<string?> GetCustomProductCommandLine(string productId);
        Task<string?> GetWinGetProductCommandLine(string catalogProductId, string categoryId);
        Task<List<Guid>> GetProductIdsWithMissingCloudContent();
    }
}
