using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Allow-lists catalog icon URLs (deterministic port of the hub's
    /// adminuiapi controllers/IconController.cs) and fetches the allow-listed bytes.
    /// </summary>
    public interface ICatalogIconService
    {
        /// <summary>
        /// A separate allow-list check, so a URL can be rejected before any fetch is attempted.
        /// </summary>
        bool IsKnownCatalogIconUrl(string iconUrl);

        /// <summary>
        /// Returns the icon as raw bytes. The call can be cancelled.
        /// </summary>
        Task<byte[]> GetCatalogIconAsync(string iconUrl, CancellationToken cancellationToken);
    }
}
