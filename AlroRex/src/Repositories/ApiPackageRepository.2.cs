/*
 * Implements the package repository by handing each query and wait to an injected package client.
 * Each method awaits its client call with ConfigureAwait(false). Most hand the result back as is;
 * only the supported-product lookup post-processes the client's vendor list through
 * SupportedProductHandler, together with the vendor factory and logger. Filters such as
 * environment, vendor and product ids pass through untouched, so their defaults reach the client
 * as given.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Utilities;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Dtos;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;

namespace AlroRex.Repositories
{
    public class ApiPackageRepository : Interfaces.IPackageRepository
    {
        private readonly IPackageClient _apiClient;
        private readonly IVendorFactory _vendorFactory;
        private readonly VelverenLogger _logger;

        public ApiPackageRepository(IPackageClient packageClient, IVendorFactory vendorFactory, ILoggerFactory loggerFactory = null)
        {
            _apiClient = packageClient;
            _vendorFactory = vendorFactory;           
            // The logger factory is optional. Without one, _logger stays null, and
            // GetSupportedProducts passes that null on to SupportedProductHandler.
            _logger = loggerFactory != null ? loggerFactory.CreateInstance(nameof(ApiPackageRepository)) : null;
        }

        public async Task<List<Vendor>> GetSupportedProducts(ProductType product)
        {
            // ConfigureAwait(false) keeps the continuation off any captured synchronization
            // context. A caller that blocks on the returned task from a UI or single-threaded
            // context therefore does not deadlock waiting for it.
            List<Vendor> supportedProducts = await _apiClient.GetSupportedProducts(product).ConfigureAwait(false);
                       
            // The raw vendor list from the client is not returned directly;
            // SupportedProductHandler builds the final list from it using the vendor factory.
            return SupportedProductHandler.GetSupportedProducts(_vendorFactory, supportedProducts, _logger);
        }

        public async Task<List<Package>> GetPackages(ProductType productType, string environmentId = "")
        {
            var packageList = await _apiClient.GetPackages(productType, environmentId).ConfigureAwait(false);
            return packageList;
        }

        public async Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts()
        {            
            var selectiveSyncProductList = await _apiClient.GetSelectiveSyncProducts().ConfigureAwait(false);
            return selectiveSyncProductList;          
        }

        /// <summary>
        /// This overload also passes product flags to the client; the environment id defaults to an
        /// empty string, as in the simpler overload.
        /// </summary>
        public async Task<List<Package>> GetPackages(ProductType productType, List<ProductFlags> productFlags, string environmentId= "")
        {
            var packageList = await _apiClient.GetPackages(productType, productFlags, environmentId).ConfigureAwait(false);
            return packageList;
        }

        /// <summary>
        /// vendorId and productId default to null and are forwarded as null, leaving any narrowing
        /// to the client.
        /// </summary>
        public async Task<List<PackageDto>> GetPackageDtos(ProductType productType, string vendorId = null, string productId = null)
        {
            var packageList = await _apiClient.GetPackageDtos(productType, vendorId, productId).ConfigureAwait(false);
            return packageList;
        }

        public async Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains()
        {
            var supersedenceChain = await _apiClient.GetSupersedenceChains().ConfigureAwait(false);
            return supersedenceChain;
        }

        public async Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr)
        {
            var updateList = await _apiClient.EvaluateAdr(evaluateAdr).ConfigureAwait(false);
            return updateList;
        }

        /// <summary>
        /// Completes when the client's wait completes; the token is passed straight through, so
        /// cancellation behaviour is the client's.
        /// </summary>
        public async Task WaitForPackagesToBeReady(CancellationToken cancellationToken)
        {
            await _apiClient.WaitForPackagesToBeReady(cancellationToken).ConfigureAwait(false);          
        }

        public async Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken)
        {
            await _apiClient.WaitForSupportedProductsToBeReady(cancellationToken).ConfigureAwait(false);
        }

        public async Task<string> GetCustomProductCommandLine(string productId)
        {
            var commandLine = await _apiClient.GetCustomProductCommandLine(productId).ConfigureAwait(false);
            return commandLine;
        }

        public async Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId)
        {
            var commandLine = await _apiClient.GetWinGetProductCommandLine(catalogProductId, categoryId).ConfigureAwait(false);
            return commandLine;
        }

        public async Task<List<Guid>> GetProductIdsWithMissingCloudContent()
        {
            var productIds = await _apiClient.GetProductIdsWithMissingCloudContent().ConfigureAwait(false);
            return productIds;
        }
    }
}
