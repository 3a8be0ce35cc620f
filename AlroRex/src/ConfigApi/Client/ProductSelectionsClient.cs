/*
 * Fetches a tenant's product selections as a string-to-bool dictionary from the productselections
 * route, passing the tenant id as a query parameter. Both public methods share one core request,
 * where a non-success status yields an empty dictionary. Only the Try variant turns
 * HttpRequestException into null.
 */
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using TallaLin.Interfaces;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
	public class ProductSelectionsClient : BaseApiClient, IProductSelectionsClient
	{
		/// <inheritdoc />
		public ProductSelectionsClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
			: base(httpClient, "api/productselections", registry, loggerFactory)
		{

		}

		/// <inheritdoc />
		public async Task<IDictionary<string, bool>> GetProductSelectionsAsync(Guid velverenTenantId)
		{
			// No cancellation is possible here, and network exceptions propagate to the caller.
			var response = await GetProductSelectionsCoreAsync(velverenTenantId, CancellationToken.None).ConfigureAwait(false);
			return response;
		}

		/// <inheritdoc />
		public async Task<IDictionary<string, bool>> TryGetProductSelectionsAsync(Guid velverenTenantId, CancellationToken cancellationToken = default)
		{
			// Only HttpRequestException is caught; cancellation and other exceptions still
			// propagate. Null means the request failed, while an empty dictionary means the server
			// answered with an error status.
			try
			{
				var response = await GetProductSelectionsCoreAsync(velverenTenantId, cancellationToken).ConfigureAwait(false);
				return response;
			}
			catch (HttpRequestException)
			{
				// Network errors (DNS failure, connection refused, etc.)
				return null;
			}
		}

		private async Task<IDictionary<string, bool>> GetProductSelectionsCoreAsync(Guid velverenTenantId, CancellationToken cancellationToken)
		{
			var response = await ExecuteRequestWithResponse<IDictionary<string, bool>>(
				(uri, ct) => _httpClient.GetAsync(uri, ct),
				async (response, ct) =>
				{
					// Only a success status reaches the body parser; any parsing error is left to
					// ParseResponse.
					if (response.IsSuccessStatusCode)
					{
						return await ParseResponse<IDictionary<string, bool>>(response, ct).ConfigureAwait(false);
					}

					// A 404 is logged as a warning and any other failure as an error. Both return
					// an empty dictionary, which callers cannot tell apart from a tenant with no
					// selections.
					if (response.StatusCode == HttpStatusCode.NotFound)
					{
						_logger.LogWarning($"No product selections found for tenantId {velverenTenantId}");
					}
					else
					{
						_logger.LogError($"Failed to get the list of product selections for tenantId {velverenTenantId} [Status code: {response.StatusCode}]");
					}

					return new Dictionary<string, bool>();
				},
				$"{_baseRoute}?velverenTenantId={velverenTenantId}", cancellationToken).ConfigureAwait(false);

			return response;
		}
	}
}
