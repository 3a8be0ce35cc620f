/*
 * Queries and drives the package catalog under api/packages. Every method builds a route string
 * and hands it to the inherited ExecuteRequest, together with either _httpClient.GetAsync or a
 * lambda that posts a JSON body; ExecuteRequest returns a result of the type given as its generic
 * argument. Optional filters are added as query parameters only when they are non-empty. The two
 * command-line lookups turn a 404 ConfigApiException into an empty string. The two wait methods
 * are the only ones that accept a CancellationToken, and they discard the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Helpers;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.Dtos;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Client
{
    public class PackageClient : BaseApiClient, IPackageClient
    {
        public PackageClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/packages", registry, loggerFactory)
        {

        }

        /// <summary>
        /// The enum is interpolated through ToString, which gives the member name for a defined
        /// value.
        /// </summary>
        public async Task<List<Vendor>> GetSupportedProducts(ProductType product)
        {
            var response = await ExecuteRequest<List<Vendor>>(_httpClient.GetAsync, $"{this._baseRoute}/supportedproducts?productType={product}")
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// environmentId is optional: null or empty leaves the parameter out. Otherwise it follows
        /// productType, so "e1" gives packages?productType=X&amp;environmentId=e1.
        /// </summary>
        public async Task<List<Package>> GetPackages(ProductType productType, string environmentId = "")
        {
            var environmentIdParam = !string.IsNullOrEmpty(environmentId) ? "&environmentId=" + environmentId : "";
            var response = await ExecuteRequest<List<Package>>(_httpClient.GetAsync, $"{this._baseRoute}/packages?productType={productType}{environmentIdParam}")
                .ConfigureAwait(false);

            return response;
        }

        public async Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts()
        {
            var response = await ExecuteRequest<List<SelectiveSyncDisplay>>(_httpClient.GetAsync, $"{this._baseRoute}/selectivesyncproducts")
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// This overload also narrows by product. Each flag with a non-empty ObjectId becomes a
        /// repeated productIds parameter, and flags holding Guid.Empty are dropped. For flags A,
        /// Guid.Empty and B with environment "e1", the route is
        /// packages?productType=X&amp;environmentId=e1&amp;productIds=A&amp;productIds=B.
        /// </summary>
        public async Task<List<Package>> GetPackages(ProductType productType, List<ProductFlags> productFlags, string environmentId = "")
        {
            var environmentIdParam = !string.IsNullOrEmpty(environmentId) ? "&environmentId=" + environmentId : "";
            var queryString = string.Join("&", productFlags
                .Where(pf => pf.ObjectId != Guid.Empty)
                .Select(pf => $"productIds={pf.ObjectId}"));

            var response = await ExecuteRequest<List<Package>>(_httpClient.GetAsync, $"{this._baseRoute}/packages?productType={productType}{environmentIdParam}&{queryString}")
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// vendorId and productId are independent optional filters, each appended only when
        /// non-empty. Passing neither leaves only productType in the query.
        /// </summary>
        public async Task<List<PackageDto>> GetPackageDtos(ProductType productType, string vendorId = null, string productId = null)
        {
            var vendorQuery = !string.IsNullOrEmpty(vendorId) ? "&vendorId=" + vendorId : "";
            var productQuery = !string.IsNullOrEmpty(productId) ? "&productId=" + productId : "";
            var response = await ExecuteRequest<List<PackageDto>>(_httpClient.GetAsync, $"{this._baseRoute}/packagedtos?productType={productType}{vendorQuery}{productQuery}")
                .ConfigureAwait(false);

            return response;
        }

        public async Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains()
        {
            var response = await ExecuteRequest<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>>(
                _httpClient.GetAsync, 
                $"{this._baseRoute}/supersedencechains")
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Unlike the reads, this posts evaluateAdr as JSON; the lambda adapts PostAsJsonAsync to
        /// the single-uri delegate that ExecuteRequest takes.
        /// </summary>
        public async Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr)
        {
            var response = await ExecuteRequest<List<PackageDto>>(uri => _httpClient.PostAsJsonAsync(uri, evaluateAdr), $"{this._baseRoute}/evaluateadr")
                .ConfigureAwait(false);
            return response;
        }

        /// <summary>
        /// The generic argument object is used because only completion matters here; the awaited
        /// result is discarded, and the token lets the caller stop waiting.
        /// </summary>
        public async Task WaitForPackagesToBeReady(CancellationToken cancellationToken)
        {
            await ExecuteRequest<object>(_httpClient.GetAsync, $"{this._baseRoute}/waitready", cancellationToken)
                .ConfigureAwait(false);
        }

        public async Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken)
        {
            await ExecuteRequest<object>(_httpClient.GetAsync, $"{this._baseRoute}/waitsupportedproductsready", cancellationToken)
                .ConfigureAwait(false);
        }

        /// <summary>
        /// A 404 is read as meaning there is no custom command line, and yields string.Empty; any
        /// other ConfigApiException or failure still propagates.
        /// </summary>
        public async Task<string> GetCustomProductCommandLine(string productId)
        {
            try
            {
                return await ExecuteRequest<string>(_httpClient.GetAsync, this._baseRoute + "/customproductcommandline?productId=" + productId)
                    .ConfigureAwait(false);
            }
            catch (ConfigApiException ex) when (ex.StatusCode == 404)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Follows the same 404-to-empty rule as the custom lookup, keyed by catalog product and
        /// category.
        /// </summary>
        public async Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId)
        {
            try
            {
                return await ExecuteRequest<string>(_httpClient.GetAsync, this._baseRoute + "/wingetproductcommandline?catalogProductId=" + catalogProductId + "&categoryId=" + categoryId)
                    .ConfigureAwait(false);
            }
            catch (ConfigApiException ex) when (ex.StatusCode == 404)
            {
                return string.Empty;
            }
        }

        public async Task<List<Guid>> GetProductIdsWithMissingCloudContent()
        {
            var response = await ExecuteRequest<List<Guid>>(_httpClient.GetAsync, $"{this._baseRoute}/missingcloudcontent")
                .ConfigureAwait(false);

            return response;
        }
    }
}
