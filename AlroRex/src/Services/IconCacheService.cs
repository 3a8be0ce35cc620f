using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Keeps the product icons of the settings program in a per-user folder
    /// (<c>%LOCALAPPDATA%\RallaTix\IconCache</c>), one file per icon URL, and remembers the files
    /// it already resolved.
    /// </summary>
    public class IconCacheService : IIconCacheService
    {
        private static readonly string _cacheFolder = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RallaTix", "IconCache");

        private readonly HttpClient _httpClient;
        private readonly VelverenLogger _logger;
        private readonly ConcurrentDictionary<string, string> _paths = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public IconCacheService(HttpClient httpClient, ILoggerFactory loggerFactory = null)
        {
            _httpClient = httpClient;
            _logger = loggerFactory?.CreateInstance(nameof(IconCacheService));
        }

        public async Task<string> GetCachedIconPathAsync(string iconUrl, string productName)
        {
            if (string.IsNullOrWhiteSpace(iconUrl) || !Uri.TryCreate(iconUrl, UriKind.Absolute, out Uri uri))
            {
                return null;
            }

            if (_paths.TryGetValue(iconUrl, out string known) && File.Exists(known))
            {
                return known;
            }

            string path = Path.Combine(_cacheFolder, GetFileName(uri));
            try
            {
                if (!File.Exists(path))
                {
                    byte[] bytes = await _httpClient.GetByteArrayAsync(uri).ConfigureAwait(false);
                    Directory.CreateDirectory(_cacheFolder);
                    // Written under a temporary name first, so a half-written icon is never used.
                    string partial = path + "." + Guid.NewGuid().ToString("N") + ".part";
                    File.WriteAllBytes(partial, bytes);
                    if (File.Exists(path))
                    {
                        File.Delete(partial);
                    }
                    else
                    {
                        File.Move(partial, path);
                    }
                }
                _paths[iconUrl] = path;
                return path;
            }
            catch (Exception ex)
            {
                LogDiagnostic($"The icon of '{productName}' ({iconUrl}) is not available: {ex.Message}");
                return null;
            }
        }

        public Task PreloadIconsAsync(IEnumerable<(string iconUrl, string productName)> icons)
        {
            return Task.WhenAll((icons ?? Enumerable.Empty<(string iconUrl, string productName)>())
                .GroupBy(icon => icon.iconUrl, StringComparer.OrdinalIgnoreCase)
                .Select(group => GetCachedIconPathAsync(group.Key, group.First().productName)));
        }

        public void ClearCache()
        {
            _paths.Clear();
        }

        public void LogDiagnostic(string message)
        {
            _logger?.LogDebug(message);
        }

        /// <summary>The URL's hash, with the extension of its path (".png" when it has none).</summary>
        private static string GetFileName(Uri uri)
        {
            string extension = Path.GetExtension(uri.AbsolutePath);
            if (string.IsNullOrEmpty(extension) || extension.Length > 5)
            {
                extension = ".png";
            }
            using (var sha = SHA256.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(uri.AbsoluteUri));
                return BitConverter.ToString(hash).Replace("-", string.Empty).ToLowerInvariant() + extension;
            }
        }
    }
}
