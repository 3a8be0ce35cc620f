/*
 * Operations on the publisher connection: creating keys, reading, testing, and a discovered count
 * that may be null.
 */
using AlroRex.ConfigApi.DTOs;
using TordeNia;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface ICloudConnectionApiClient
    {
        Task<CloudConnectionDto> CreatePublisherConnectionKeysAsync();
        Task<PublisherConnection> GetConnectionAsync();
        /// <summary>
        /// Unlike GetConnectionAsync, this result is nullable.
        /// </summary>
        Task<PublisherConnection?> TryGetConnectionAsync();
        Task<bool> TestConnectionAsync();
        Task<int?> GetMigrationDiscoveredCountAsync();
    }
}
