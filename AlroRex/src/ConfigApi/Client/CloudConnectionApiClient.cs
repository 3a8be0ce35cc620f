/*
 * Wraps the cloud connection endpoints under the api/cloudconnection route. Each method builds a
 * URI from the base route and hands an HttpClient call to the base class's ExecuteRequest or
 * ExecuteRequestOrDefault helpers. Key creation is the only PUT and sends no body; every other
 * call is a GET. GetConnectionAsync builds on TryGetConnectionAsync and replaces a null result
 * with a new PublisherConnection.
 */
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using TordeNia;
using velveren.Logger.Extensions;
using System.Net.Http;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;

namespace AlroRex.ConfigApi.Client
{
	public class CloudConnectionApiClient : BaseApiClient, ICloudConnectionApiClient
	{
		public CloudConnectionApiClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
		: base(httpClient, "api/cloudconnection", registry, loggerFactory)
		{
		}

		public async Task<CloudConnectionDto> CreatePublisherConnectionKeysAsync()
		{
			// Unlike ExecuteRequestOrDefault, this call passes no fallback value or description,
			// and the log line after it runs only once the await completes.
			var publisherConnection = await ExecuteRequest<CloudConnectionDto>(
				uri => _httpClient.PutAsync(uri, null),
				_baseRoute)
				.ConfigureAwait(false);

			_logger.LogInformation("Publisher connection keys created");

			return publisherConnection;
		}

		public async Task<PublisherConnection> GetConnectionAsync()
		{
			var publisherConnection = await TryGetConnectionAsync().ConfigureAwait(false);

			// A null from TryGetConnectionAsync becomes a new PublisherConnection, so this method
			// does not return null.
			if (publisherConnection is null)
			{
				_logger.LogDebug("Failed to retrieve the connection information from ConfigApi, using a default unconfigured connection");
				return new PublisherConnection();
			}

			_logger.LogDebug($"Received the connection information from ConfigApi [Configured: {publisherConnection.IsConfigured}] [Connected: {publisherConnection.Connected}]");

			return publisherConnection;
		}

		public async Task<CloudConnectionStatusDto> GetConnectionStatusAsync()
		{
			// The DTO passed here is the fallback given to the helper, describing a disconnected,
			// unconfigured state.
			var status = await ExecuteRequestOrDefault(
					(uri, ct) => _httpClient.GetAsync(uri, ct),
					$"{_baseRoute}/status",
                    "retrieving the cloud connection status",
					new CloudConnectionStatusDto()
					{
						Connected = false,
						IsConfigured = false,
					    StatusText  = "Not Configured"
					}
				).ConfigureAwait(false);

			return status;
		}

		public async Task<PublisherConnection> TryGetConnectionAsync()
		{
			var publisherConnection = await ExecuteRequestOrDefault<PublisherConnection>(
					(uri, ct) => _httpClient.GetAsync(uri, ct),
					_baseRoute,
					"verifying the connection to the cloud"
				).ConfigureAwait(false);

			return publisherConnection;
		}

		public async Task<bool> TestConnectionAsync()
		{
			// Unlike the status call, no explicit fallback is passed, so the helper decides the
			// result when the request does not succeed.
			var result = await ExecuteRequestOrDefault<bool>(
					(uri, ct) => _httpClient.GetAsync(uri, ct),
					$"{_baseRoute}/test",
					"testing the connection to the cloud"
				)
				.ConfigureAwait(false);

			return result;
		}

		public async Task<int?> GetMigrationDiscoveredCountAsync()
		{
			// The nullable int lets a missing count be null rather than zero.
			var count = await ExecuteRequestOrDefault<int?>(
					(uri, ct) => _httpClient.GetAsync(uri, ct),
					$"{_baseRoute}/migration/discovered-count",
					"retrieving the migration discovered applications count"
				)
				.ConfigureAwait(false);

			return count;
		}
	}
}
