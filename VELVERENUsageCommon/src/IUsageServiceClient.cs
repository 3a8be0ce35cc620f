using System.Net.Http;
using System.Threading.Tasks;
using VELVEREN.Usage.Common.Models;

namespace VELVEREN.Usage.Common
{
    /// <summary>
    /// Legacy contract. It is kept so projects compiled against the original package keep building.
    /// </summary>
    [System.Obsolete( "Use velveren.usage.common.IUsageClient. Retained for backward compatibility; it will not gain new features.")]
    public interface IUsageServiceClient
    {
        /// <summary>
        /// The overloads without an HttpClient leave the choice of client to the implementation;
        /// the others send through the one given.
        /// </summary>
        Task<bool> SendUsageAsync<T>( T data );
        Task<bool> SendUsageAsync<T>( T data, HttpClient client );

        /// <summary>
        /// The Detailed overloads return the full UsageResult instead of collapsing it to success
        /// or failure.
        /// </summary>
        Task<UsageResult> SendUsageDetailedAsync<T>( T data );
        Task<UsageResult> SendUsageDetailedAsync<T>( T data, HttpClient client );
    }
}
