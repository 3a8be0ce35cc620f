/*
 * Answers package, vendor and product queries in-process. Most methods call the synchronous
 * package service and wrap its result with Task.FromResult, so callers get the same async shape as
 * a client-backed repository. Readiness waits are awaited on the package service. Command lines
 * for custom and WinGet products come from the custom catalog service, which loads an SDP; its
 * main argument is returned, or an empty string when there is none.
 */
using PelbeFen;
using TordeNia;
using System.Collections.Generic;
using System.Threading.Tasks;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Dtos;
using AlroRex.Helpers;
using AlroRex.Services;
using TorriLor;
using System;
using System.Threading;
using AlroRex.Services.ProductTree;

namespace AlroRex.Repositories
{
    public class InternetPackageRepository : IPackageRepository
    {
        private readonly IPackageService _packageService;
        private readonly CustomCatalogService _customCatalogService;

        public InternetPackageRepository(IPackageService packageService, CustomCatalogService customCatalogService)
        {
            _packageService = packageService;
            _customCatalogService = customCatalogService;
        }

        /// <summary>
        /// The service runs synchronously on the calling thread and the returned task is already
        /// complete, so an exception from the service is thrown here rather than stored in the
        /// task.
        /// </summary>
        public Task<List<Vendor>> GetSupportedProducts(Enums.ProductType product)
        {
            var products = _packageService.GetSupportedProducts(product);

            return Task.FromResult(products);
        }

        public Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts()
        {
            var products = _packageService.GetSelectiveSyncProducts();

            return Task.FromResult(products);
        }

        public Task<List<Package>> GetPackages(Enums.ProductType productType, string environmentId = "")
        {
            var packages = _packageService.GetPackages(productType, environmentId);

            return Task.FromResult(packages);
        }

        public Task<List<Package>> GetPackages(Enums.ProductType productType, List<ProductFlags> productFlags, string environmentId = "")
        {
            var packages = _packageService.GetPackages(productType, productFlags, environmentId);

            return Task.FromResult(packages);
        }

        public Task<List<PackageDto>> GetPackageDtos(Enums.ProductType productType, string? vendorId = null, string? productId = null)
        {
            var packages = _packageService.GetPackageDtos(productType, vendorId, productId);

            return Task.FromResult(packages);
        }

        public Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains()
        {
            var supersedenceChains = _packageService.GetSupersedenceChains();

            return Task.FromResult(supersedenceChains);
        }

        /// <summary>
        /// Evaluation runs synchronously in the package service; the list of package DTOs it
        /// returns is wrapped unchanged.
        /// </summary>
        public Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr)
        {
            var supersedenceChains = _packageService.EvaluateAdr(evaluateAdr);

            return Task.FromResult(supersedenceChains);
        }

        public async Task WaitForPackagesToBeReady(CancellationToken cancellationToken)
        {
            await _packageService.WaitForPackagesToBeReady(cancellationToken).ConfigureAwait(false);
        }
        public async Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken)
        {
            await _packageService.WaitForSupportedProductsToBeReady(cancellationToken).ConfigureAwait(false);
        }

        public async Task<string> GetCustomProductCommandLine(string productId)
        {
            // CancellationToken.None means the caller cannot cancel this lookup. A null SDP, or a
            // null main argument, yields an empty string.
            var sdp = await _customCatalogService.GetSdp(productId, CancellationToken.None).ConfigureAwait(false);
            
            return sdp?.GetMainArg(false) ?? string.Empty; 
        }

        public async Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId)
        {
            // Both ids must parse as GUIDs. If either fails, for example a categoryId of "abc",
            // the catalog service is not called and an empty string is returned.
            if (Guid.TryParse(catalogProductId, out Guid catalogProductGuid) && Guid.TryParse(categoryId, out Guid categoryIdGuid))
            {
                var sdp = await _customCatalogService.GetWinGetSdp(catalogProductGuid, categoryIdGuid, CancellationToken.None).ConfigureAwait(false);
                return sdp?.GetMainArg(false) ?? string.Empty; 
            }

            return string.Empty;
        }

        public Task<ProductFilterIndex> GetProductFilterIndex(Enums.ProductType productType, string? environmentId = null)
        {
            // Null and empty environmentId both select the overload without an environment, so ""
            // and null give the same index.
            var index = string.IsNullOrEmpty(environmentId) 
                ? _packageService.GetProductFilterIndex(productType)
                : _packageService.GetProductFilterIndex(productType, environmentId);
            
            return Task.FromResult(index);
        }

        public Task<List<Guid>> GetProductIdsWithMissingCloudContent()
        {
            // Copies the service's ids into a new list, so the caller can change the returned list
            // without changing the service's collection.
            var productIds = new List<Guid>(_packageService.GetProductIdsWithMissingCloudContent());
            return Task.FromResult(productIds);
        }
    }
}
