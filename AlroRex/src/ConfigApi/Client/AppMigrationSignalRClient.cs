/*
 * Subscribes a SignalR client connection to the five migration and discovery messages pushed by
 * the hub named "AppMigrationHub". Once the connection is up, each message name is bound to a
 * typed handler that forwards the payload to the inherited HandleEvent.
 */
using Microsoft.AspNet.SignalR.Client;
using TallaLin.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using System.Net.Http;

namespace AlroRex.ConfigApi.Client
{
    public class AppMigrationSignalRClient : BaseSignalRClient
    {
        public AppMigrationSignalRClient(
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            IRegistry registryProvider,
            ILoggerFactory loggerFactory = null)
            : base(registryProvider, "AppMigrationHub", httpClient, eventAggregator, loggerFactory)
        {
        }

        /// <summary>
        /// Each On call returns a subscription handle, and adding it to _disposables keeps every
        /// handle together with the others that collection holds.
        /// </summary>
        protected override void OnConnected()
        {
            // The string names the client method the hub invokes. The payload is deserialized into
            // the generic type given, which must match the message the hub sends under that name.
            _disposables.Add(_hub.On<DiscoveryTotalChanged>(
                "ReceiveDiscoveredAppsCount",
                e => HandleEvent(e)));

            _disposables.Add(_hub.On<DiscoveryProgressChanged>(
                "ReceiveMigrationProgress",
                e => HandleEvent(e)));

            _disposables.Add(_hub.On<DiscoveryIntervalChanged>(
                "ReceiveDiscoveryIntervalChanged",
                e => HandleEvent(e)));

            _disposables.Add(_hub.On<MigrationStopEvent>(
                "ReceiveMigrationStop",
                e => HandleEvent(e)));

            _disposables.Add(_hub.On<EnableMigrationEvent>(
                "ReceiveEnableMigration",
                e => HandleEvent(e)));
        }
    }
}
