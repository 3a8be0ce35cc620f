using AlroRex.Dtos;
using AlroRex.Factories;
using AlroRex.ConfigApi.Client.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Client for the ConfigApi filter index endpoints; every route is built under the
    /// "api/filters" base route passed to the base class.
    /// </summary>
    public class FilterClient : BaseApiClient, IFilterClient
    {
        public FilterClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/filters", registry, loggerFactory)
        {

        }

        /// <summary>
        /// Gets the filter index for a given product type
        /// </summary>
        /// <param name="productType">The product type</param>
        /// <param name="environmentId">Optional environment ID to get filter index for a specific environment</param>
        /// <returns>The filter index dto</returns>
        public async Task<ProductFilterIndexDto> GetProductFilterIndex(ProductType productType, string environmentId = null)
        {
            // A null or empty environment id adds no query parameter at all, so the service gets
            // only productType. The id is appended unescaped, so it must already be valid in a
            // query string.
            var environmentIdParam = !string.IsNullOrEmpty(environmentId) ? $"&environmentId={environmentId}" : "";
            return await ExecuteRequest<ProductFilterIndexDto>(_httpClient.GetAsync, $"{_baseRoute}/filterindex?productType={productType}{environmentIdParam}").ConfigureAwait(false);
        }

        /// <summary>
        /// Checks if there is a newer filter index available
        /// </summary>
        /// <param name="productType">The product type</param>
        /// <param name="currentFilterIndexId">The current filter index id</param>
        /// <param name="environmentId">Optional environment ID to check for a specific environment</param>
        /// <returns>True if a newer filter index is available</returns>
        public async Task<bool> IsNewFilterIndexAvailable(ProductType productType, Guid currentFilterIndexId, string environmentId = null)
        {
            var environmentIdParam = !string.IsNullOrEmpty(environmentId) ? $"&environmentId={environmentId}" : "";
            // The Guid formats in its default hyphenated form, for example
            // "currentFilterIndexId=00000000-0000-0000-0000-000000000000" style, and the enum
            // formats by its name.
            return await ExecuteRequest<bool>(_httpClient.GetAsync, $"{_baseRoute}/newfilteravailable?productType={productType}&currentFilterIndexId={currentFilterIndexId}{environmentIdParam}").ConfigureAwait(false);
        }

        /// <summary>
        /// Rebuild the filter index
        /// </summary>
        public async Task RebuildFilterIndices()
        {
            // A POST with a null body; the response is read as object only so ExecuteRequest has a
            // type to deserialize into, and the result is discarded.
            await ExecuteRequest<object>(uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/rebuild").ConfigureAwait(false);
        }
    }
}
