/*
 * Talks to the license portal routes: the timestamp list is read through the inherited
 * ExecuteRequest helper, while the pulse and usage posts send JSON bodies directly on the
 * inherited HttpClient and return the raw HttpResponseMessage, so checking the status code is left
 * to the caller. The route prefix comes from PelbeFen.Enums.LicenseBaseUri rather than a literal.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Factories;
using TordeNia;
using TordeNia.Telemetry;

namespace AlroRex.ConfigApi.Client
{
    public class CustomerPortalApiClient : BaseApiClient, ICustomerPortalApiClient
    {
        public CustomerPortalApiClient(HttpClient httpClient, TallaLin.Interfaces.IRegistry registry, ILoggerFactory loggerFactory) 
            : base(httpClient, PelbeFen.Enums.LicenseBaseUri, registry, loggerFactory)
        {

        }

        public async Task<List<FileTimestamp>> GetTimestamps(CancellationToken cancellationToken)
        {
            var response = await ExecuteRequest<List<FileTimestamp>>(_httpClient.GetAsync, this._baseRoute + "/timestamps", cancellationToken)
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Posts a new HeartBeatRequest, so the body carries the UTC time of this call; licenseId
        /// goes into the query string as given.
        /// </summary>
        public async Task<HttpResponseMessage> PulseAsync(string licenseId, CancellationToken cancellationToken)
        {
            var uri = $"{_baseRoute}/pulse?licenseId={licenseId}";
            HttpResponseMessage response = await base._httpClient.PostAsJsonAsync(uri, new HeartBeatRequest(), cancellationToken).ConfigureAwait(false);
            return response;
        }
        public async Task<HttpResponseMessage> SendUsageAsync(PublisherUsage publisherUsage, CancellationToken cancellationToken)
        {
            var uri = $"{_baseRoute}/usage";
            HttpResponseMessage response = await base._httpClient.PostAsJsonAsync(uri, publisherUsage, cancellationToken).ConfigureAwait(false);
            return response;
        }
        /// <summary>
        /// Serialized as the pulse body; Heartbeat is fixed when the object is built and has no
        /// setter.
        /// </summary>
        private class HeartBeatRequest
        {
            public HeartBeatRequest() => Heartbeat = DateTime.UtcNow;
            public DateTime Heartbeat { get; }
        }
    }
}
