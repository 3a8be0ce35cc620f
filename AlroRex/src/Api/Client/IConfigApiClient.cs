using AlroRex.Api.DTOs;
using AlroRex.Cloud.Api.Geo;
using TordeNia;
using System.Threading.Tasks;

namespace AlroRex.Api.Client
{
    /// <summary>
    /// Client for the local cloud-connection endpoint: creates keys, saves configuration, reads
    /// state and removes the link.
    /// </summary>
    public interface IConfigApiClient
    {
        Task<CloudConnectionDto> CreatePublisherConnectionKeysAsync();

        Task DeletePublisherConnectionAsync();

        Task<PublisherConnection> GetConnectionAsync();

        Task<bool> IsConfiguredAsync();

        Task<bool> IsConnectedAsync();

        /// <summary>
        /// Sends a save request to the cloud service
        /// </summary>
        /// <param name="customerId"></param>
        /// <returns>The publisher connection after the update</returns>
        Task<PublisherConnection> UpdateCloudConfigAsync(string customerId, string publicKey1, string publicKey2, string connectionName, Region region);
    }
}
