/*
 * Wraps the cloud connection endpoints of the configuration service, using the request helpers
 * inherited from BaseApiClient. Creating connection keys sends a PUT with no body. Every read is a
 * GET, either against the base route or against a sub-route of it. GetConnectionAsync builds on
 * TryGetConnectionAsync, so its callers get a PublisherConnection object even when that lookup
 * yields null.
 */
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using static AlroRex.Extensions.ObjectExtensions;
using System.Net.Http;
using System.Threading.Tasks;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using TordeNia;

namespace AlroRex.ConfigApi.Client;

public class CloudConnectionApiClient : BaseApiClient, ICloudConnectionApiClient
{
	public CloudConnectionApiClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory) :
		base(httpClient, "api/cloudconnection", registry, loggerFactory)
	{ }

	public async Task<CloudConnectionDto> CreatePublisherConnectionKeysAsync()
	{
		// The PUT targets the base route itself and sends null content, so the request carries no
		// body.
		var cloudConnection = await
			ExecuteRequest<CloudConnectionDto>(uri => _httpClient.PutAsync(uri, null!), _baseRoute)
				.ConfigureAwait(false);

		// This runs only after the awaited request has completed.
		_logger.LogInformation("Publisher connection keys created");

		return cloudConnection;
	}

	public async Task<PublisherConnection> GetConnectionAsync()
	{
		var cloudConnection = await TryGetConnectionAsync().ConfigureAwait(false);
		// A null result here becomes a fresh, unconfigured PublisherConnection rather than being
		// passed on.
		if (cloudConnection.IsNull())
		{
			_logger.LogDebug("Failed to retrieve the connection information from ConfigApi, using a default unconfigured connection");
			return new PublisherConnection();
		}
		_logger.LogDebug($"Received the connection information from ConfigApi [Configured: {cloudConnection.IsConfigured}] [Connected: {cloudConnection.Connected}]");
		return cloudConnection;
	}

	public async Task<PublisherConnection> TryGetConnectionAsync()
	{
		// The description text is handed to the helper together with the request, and this method
		// returns whatever the helper yields, null included.
		var cloudConnection = await
			ExecuteRequestOrDefault<PublisherConnection>((uri, ct) =>
					_httpClient.GetAsync(uri, ct),
					_baseRoute, "verifying the connection to the cloud")
				.ConfigureAwait(false);

		return cloudConnection;
	}

	public async Task<bool> TestConnectionAsync()
	{
		var cloudConnection = await
			ExecuteRequestOrDefault<bool>((uri, ct) =>
					_httpClient.GetAsync(uri, ct),
					$"{_baseRoute}/test",
					"testing the connection to the cloud",
					false)
				.ConfigureAwait(false);

		return cloudConnection;
	}

	public async Task<int?> GetMigrationDiscoveredCountAsync()
	{
		var cloudConnection = await
			ExecuteRequestOrDefault<int?>((uri, ct) =>
					_httpClient.GetAsync(uri, ct),
					$"{_baseRoute}/migration/discovered-count",
					"retrieving the migration discovered applications count",
					null,
					false)
				.ConfigureAwait(false);

		return cloudConnection;
	}
}
