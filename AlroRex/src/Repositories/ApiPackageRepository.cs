/*
 * Serves package, vendor and product data by forwarding each request to an injected package client
 * and awaiting its result. GetSupportedProducts is the only method that reshapes data: it passes
 * the client's products, with the vendor factory and logger, through SupportedProductHandler to
 * build the vendor list. Every other method returns the client's result unchanged. The Wait
 * methods let callers pause, under a cancellation token, until the client's data is ready. Every
 * await uses ConfigureAwait(false), so continuations do not resume on the caller's synchronization
 * context.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Repositories.Interfaces;
using AlroRex.Utilities;
using PelbeFen;
using TordeNia;
using TordeNia.Dtos;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Threading;

namespace AlroRex.Repositories
{
    public class ApiPackageRepository : IPackageRepository
    {
        private readonly IPackageClient _apiClient;
        private readonly IVendorFactory _vendorFactory;
        /// <summary>
        /// Null when the constructor gets no logger factory; it is stored and handed to
        /// SupportedProductHandler as is.
        /// </summary>
        private readonly velveren.Logger.VelverenLogger _logger;

        public ApiPackageRepository(IPackageClient packageClient, IVendorFactory vendorFactory, ILoggerFactory? loggerFactory = null)
        {
            _apiClient = packageClient;
            _vendorFactory = vendorFactory;
            _logger = loggerFactory?.CreateInstance(nameof(ApiPackageRepository));
        }

        /// <summary>
        /// Works in two steps: the client's raw supported-product list is fetched first, then
        /// SupportedProductHandler turns it into vendors using the vendor factory.
        /// </summary>
        public async Task<List<Vendor>> GetSupportedProducts(Enums.ProductType product)
        {
            var products = await _apiClient.GetSupportedProducts(product).ConfigureAwait(false);
            
            return SupportedProductHandler.GetSupportedProducts(_vendorFactory, products, _logger);
        }

        /// <summary>
        /// An empty environmentId is the default and goes to the client unchanged; this class gives
        /// it no meaning of its own.
        /// </summary>
        public async Task<List<Package>> GetPackages(Enums.ProductType productType, string environmentId = "")
        {
            return await _apiClient.GetPackages(productType, environmentId).ConfigureAwait(false);
        }

        public async Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts()
        {
            return await _apiClient.GetSelectiveSyncProducts().ConfigureAwait(false);
        }


        /// <summary>
        /// Same as the other overload, except that the product flags list is also passed through to
        /// the client.
        /// </summary>
        public async Task<List<Package>> GetPackages(Enums.ProductType productType, List<ProductFlags> productFlags, string environmentId = "")
        {
            return await _apiClient.GetPackages(productType, productFlags, environmentId).ConfigureAwait(false);
        }

        public async Task<List<PackageDto>> GetPackageDtos(Enums.ProductType productType, string? vendorId = null, string? productId = null)
        {
            return await _apiClient.GetPackageDtos(productType, vendorId, productId).ConfigureAwait(false);
        }

        public async Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains()
        {
            return await _apiClient.GetSupersedenceChains().ConfigureAwait(false);
        }

        public async Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr)
        {
            return await _apiClient.EvaluateAdr(evaluateAdr).ConfigureAwait(false);
        }

        /// <summary>
        /// Completes when the client's wait completes; a cancellation or fault from the client
        /// surfaces through this task.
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
            return await _apiClient.GetCustomProductCommandLine(productId).ConfigureAwait(false);
        }

        public async Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId)
        {
            return await _apiClient.GetWinGetProductCommandLine(catalogProductId, categoryId).ConfigureAwait(false);
        }

        public async Task<List<Guid>> GetProductIdsWithMissingCloudContent()
        {
            return await _apiClient.GetProductIdsWithMissingCloudContent().ConfigureAwait(false);
        }
    }
}
