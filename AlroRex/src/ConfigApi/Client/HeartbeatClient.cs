/*
 * Polls the ConfigApi heartbeat route until a response carrying a server name arrives or the
 * timeout passes. The public method loops over a private single-request helper with a 100 ms pause
 * between attempts, and returns null on timeout.
 */
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Controllers;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using TallaLin.Interfaces;
using System;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    public class HeartbeatClient : BaseApiClient, IHeartbeatClient
	{

		public HeartbeatClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory) : base(httpClient, "api/heartbeat", registry, loggerFactory)
		{

		}

		/// <summary>
		/// Checks if the ConfigApi heartbeat endpoint is available
		/// </summary>
		/// <param name="timeoutInSeconds">Seconds before aborting the request</param>
		/// <returns>The heartbeat response from the server</returns>
		public async Task<HeartbeatResponse> CheckHeartbeatAsync(int timeoutInSeconds = 3)
		{
			// The token is checked only after each attempt and is not passed to the request. So
			// there is always at least one attempt, and the last one can run past the timeout, for
			// example beyond 3 seconds.
			using var heartbeatCancellationToken = new CancellationTokenSource(TimeSpan.FromSeconds(timeoutInSeconds));
			_logger.LogDebug("Checking the status of the ConfigApi");

			do
			{
				var response = await CheckHeartbeatAsync().ConfigureAwait(false);
				if (response != null)
				{
					_logger.LogDebug($"The ConfigApi is running on server '{response.ServerName}' with version '{response.Version}'");
					return response;
				}

				await Task.Delay(100).ConfigureAwait(false);
			}
			while (!heartbeatCancellationToken.Token.IsCancellationRequested);

			_logger.LogDebug("ConfigApi heartbeat check timed out");
			return null;
		}

		/// <summary>
		/// Returns null both when the request fails and when the body has a blank ServerName; the
		/// loop treats both as "retry".
		/// </summary>
		private async Task<HeartbeatResponse> CheckHeartbeatAsync()
		{
			var response = await ExecuteRequestOrDefault<HeartbeatResponse>(
				(uri, ct) => _httpClient.GetAsync(uri, ct),
				_baseRoute, "checking the ConfigApi heartbeat", null, logErrorOnException: true).ConfigureAwait(false);

			if (response is null)
			{
				return null;
			}

			// A body without a server name is treated as the API not being ready.
			if (string.IsNullOrWhiteSpace(response.ServerName))
			{
				_logger.LogWarning("ConfigApi heartbeat returned invalid response");
				return null;
			}

			return response;
		}
	}
}
