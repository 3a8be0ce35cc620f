/*
 * Adapts the synchronous package service to the asynchronous package repository contract. Most
 * members call the service directly and wrap its result in a completed task. The two waits and the
 * command-line lookups truly await their services. Command lines for custom and WinGet products
 * come from the custom catalog service, and empty text stands for "no command line".
 */
using AlroRex.Helpers;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using TordeNia;
using TordeNia.Dtos;
using PelbeFen;
using TorriLor;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    public class InternetPackageRepository : IPackageRepository
    {
        private readonly IPackageService _packageService;
        private readonly CustomCatalogService _customCatalogService;

        /// <summary>
        /// Both services are only stored here; every member later delegates to one of them.
        /// </summary>
        public InternetPackageRepository(IPackageService packageService, CustomCatalogService customCatalogService)
        {
            _packageService = packageService;
            _customCatalogService = customCatalogService;
        }

        /// <summary>
        /// Because this method is not async, the service call runs on the caller's thread before
        /// the task exists, so a service exception is thrown directly rather than stored in the
        /// returned task. The other Task.FromResult members behave the same way.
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
            List<Package> packages = _packageService.GetPackages(productType, environmentId);

            return Task.FromResult(packages);
        }

        public Task<List<Package>> GetPackages(Enums.ProductType productType, List<ProductFlags> productFlags, string environmentId = "")
        {
            List<Package> packages = _packageService.GetPackages(productType, productFlags, environmentId);

            return Task.FromResult(packages);
        }

        public Task<List<PackageDto>> GetPackageDtos(Enums.ProductType productType, string vendorId = null, string productId = null)
        {
            var packages = _packageService.GetPackageDtos(productType, vendorId, productId);

            return Task.FromResult(packages);
        }

        public Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains()
        {
            var chains = _packageService.GetSupersedenceChains();

            return Task.FromResult(chains);
        }

        public Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr)
        {
            var packages = _packageService.EvaluateAdr(evaluateAdr);

            return Task.FromResult(packages);
        }

        /// <summary>
        /// Wait until DP content is ready in every configured MDA Environment
        /// </summary>
        public async Task WaitForPackagesToBeReady(CancellationToken cancellationToken)
        {
            // ConfigureAwait(false) lets the continuation run without the caller's synchronization
            // context; the token is passed through unchanged.
            await _packageService.WaitForPackagesToBeReady(cancellationToken)
                .ConfigureAwait(false);
        }

        public async Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken)
        {
            await _packageService.WaitForSupportedProductsToBeReady(cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Awaits the custom catalog's package for this product and returns its main argument.
        /// </summary>
        public async Task<string> GetCustomProductCommandLine(string productId)
        {
            var sdp = await _customCatalogService.GetSdp(productId).ConfigureAwait(false);
            // A missing package or a null main argument both give an empty string, so callers
            // never receive null.
            var commandLine = sdp?.GetMainArg() ?? string.Empty;
            return commandLine;
        }

        public async Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId)
        {
            // Both identifiers must parse as GUIDs before the catalog is asked. For example, a
            // product id of "abc" returns an empty string without any catalog call.
            if (Guid.TryParse(catalogProductId, out var id))
            {
                if (Guid.TryParse(categoryId, out var cId))
                {
                    var sdp = await _customCatalogService.GetWinGetSdp(id, cId).ConfigureAwait(false);
                    var commandLine = sdp?.GetMainArg() ?? string.Empty;
                    return commandLine;
                }
                

            }
            return string.Empty;
        }

        /// <summary>
        /// A null or empty environment id selects the service overload that takes no environment;
        /// any other value is passed through.
        /// </summary>
        public Task<ProductFilterIndex> GetProductFilterIndex(Enums.ProductType productType, string environmentId = null)
        {
            var index = string.IsNullOrEmpty(environmentId)
               ? _packageService.GetProductFilterIndex(productType)
               : _packageService.GetProductFilterIndex(productType, environmentId);
            
            return Task.FromResult(index);
        }

        public Task<List<Guid>> GetProductIdsWithMissingCloudContent()
        {
            // The service's sequence is copied into a new list to satisfy the List return type.
            var productIds = new List<Guid>(_packageService.GetProductIdsWithMissingCloudContent());
            return Task.FromResult(productIds);
        }
    }
}
