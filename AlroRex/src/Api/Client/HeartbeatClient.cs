/*
 * Polls the heartbeat endpoint until it answers with success or a timeout passes, and counts a
 * request exception as a failed beat.
 */
using AlroRex.Api.Client;
using VellaRix;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Api.Client
{
    public class HeartbeatClient : BaseApiClient, IHeartbeatClient
    {
        public HeartbeatClient(HttpClient httpClient) : base(httpClient, "api/heartbeat")
        {

        }

        public async Task<bool> CheckHeartbeatAsync(int timeoutInSeconds = 3)
        {
            // this will cancel once it has been running for the given timeout
            CancellationTokenSource heartbeatCancellationToken = new CancellationTokenSource(new TimeSpan(0, 0, timeoutInSeconds));
            Logger.Write("Checking the status of the ConfigApi", Logger.Severity.Debug);
            bool ranOnce = false;
            // ranOnce makes sure at least one request is sent even if the timeout has already
            // elapsed. With the default of 3 seconds, checks repeat about every 100 ms plus
            // request time until one succeeds or the time runs out.
            while (!ranOnce || !heartbeatCancellationToken.Token.IsCancellationRequested)
            {
                ranOnce = true;
                // With no argument this call binds to the private parameterless overload, not back
                // to this method.
                if (await CheckHeartbeatAsync())
                {
                    Logger.Write("The ConfigApi is running", Logger.Severity.Debug);
                    return true;
                }

                Thread.Sleep(100);
            }

            return false;
        }

        private async Task<bool> CheckHeartbeatAsync()
        {
            try
            {
                return (await _httpClient.GetAsync(_baseRoute)).IsSuccessStatusCode;
            }
            catch(Exception ex)
            {
                // An exception is logged and reported as false, so the loop keeps retrying instead
                // of failing.
                Logger.WriteException("while checking ConfigApi heartbeat", ex, Logger.Severity.Warning);
                return false;
            }
        }
    }
}
