/*
 * Receives self-update events pushed by the service. Once the base SignalR client connects to the
 * hub named SelfUpdateHub, OnConnected registers handlers for three server method names. Each
 * handler logs its payload and passes it to the inherited HandleEvent. Every registration returned
 * by _hub.On is kept in the inherited _disposables collection, and disposing such a registration
 * removes its handler.
 */
using System.Net.Http;
using Microsoft.AspNet.SignalR.Client;
using AlroRex.Events;
using TallaLin.Interfaces;
using AlroRex.Factories;
using velveren.Logger.Extensions;


namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// SignalR client for receiving self-update events from the service.
    /// </summary>
    public class SelfUpdateSignalRClient : BaseSignalRClient
    {
        public SelfUpdateSignalRClient(
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            IRegistry registryProvider,
            ILoggerFactory loggerFactory)
            : base(registryProvider, "SelfUpdateHub", httpClient, eventAggregator, loggerFactory)
        {
        }

        /// <summary>
        /// The strings given to _hub.On must equal the names the server invokes, such as the method
        /// names on the hub client proxy; a mismatch means the event is never received.
        /// </summary>
        protected override void OnConnected()
        {
            // _logger is always reached through ?., so a null logger from the base class skips
            // logging and does not throw.
            _logger?.LogDebug("Connected to SelfUpdateHub, subscribing to events");

            // Subscribe to NewVersionAvailable from server
            _disposables.Add(_hub.On<NewVersionAvailableEvent>("NewVersionAvailable", e =>
            {
                // Status may be null; ?. then logs an empty production version rather than failing
                // inside the handler.
                _logger?.LogInformation("Received NewVersionAvailable: Production=" + e.Status?.LatestProductionVersion);
                HandleEvent(e);
            }));

            // Subscribe to ServiceUpdateStarting from server
            _disposables.Add(_hub.On<ServiceUpdateStartingEvent>("ServiceUpdateStarting", e =>
            {
                _logger?.LogInformation("Received ServiceUpdateStarting: target=" + e.TargetVersion + ", by=" + e.InitiatedBy);
                HandleEvent(e);
            }));

            // Subscribe to ServiceUpdateComplete from server
            _disposables.Add(_hub.On<ServiceUpdateCompleteEvent>("ServiceUpdateComplete", e =>
            {
                // Success is only logged here; a failed update is passed to HandleEvent the same
                // way as a successful one.
                _logger?.LogInformation($"Received ServiceUpdateComplete: version={e.NewVersion}, success={e.Success}");
                HandleEvent(e);
            }));
        }
    }
}
