using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Manages caching of product icons from ProductsVisualCatalog
    /// </summary>
    public interface IIconCacheService
    {
        /// <summary>
        /// Gets the local file path for an icon, downloading it if necessary
        /// </summary>
        /// <param name="iconUrl">The original icon URL</param>
        /// <param name="productName">Product name for caching identification</param>
        /// <returns>Local file path to cached icon, or null if unavailable</returns>
        Task<string> GetCachedIconPathAsync(string iconUrl, string productName);

        /// <summary>
        /// Pre-downloads icons for a list of products to avoid UI blocking
        /// </summary>
        /// <param name="icons">Collection of (iconUrl, productName) tuples</param>
        Task PreloadIconsAsync(IEnumerable<(string iconUrl, string productName)> icons);

        /// <summary>
        /// Clears the in-memory icon cache, forcing re-download on next access
        /// </summary>
        void ClearCache();

        /// <summary>
        /// Logs diagnostic information about a specific icon
        /// </summary>
        /// <param name="message">Diagnostic message to log</param>
        void LogDiagnostic(string message);
    }
}
