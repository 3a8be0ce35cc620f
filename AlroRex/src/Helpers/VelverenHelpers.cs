/*
 * Computes SHA-1 and SHA-256 of a file in a single read pass and returns lowercase hex strings
 * plus a Base64 SHA-1 digest, retrying on IO errors with exponential back-off. A second method
 * accepts a URL only if it is one of three fixed catalog download bases followed by a well-formed
 * 20-character licence key. The retried delegate opens the file itself, so each attempt reads
 * through a fresh stream.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Buffers;
using Polly;
using Polly.Retry;
using velveren.Logger;

namespace AlroRex.Helpers;

public static class VelverenHelpers
{
    private const int MaxRetryAttempts = 5;
    private const int RetryBackOffMs = 200;
    private const int BufferSize = 128 * 1024; // 128 KB, a multiple of 4KB

    /// <summary>
    /// Allows five retries after the first try, waiting 200, 400, 800, 1600 and 3200 ms (attempt n
    /// waits 200 × 2^(n−1)). Only IOException is retried; any other exception propagates at once.
    /// </summary>
    private static readonly AsyncRetryPolicy _hashRetryPolicy = Policy
        .Handle<IOException>()
        .WaitAndRetryAsync(MaxRetryAttempts, attempt => TimeSpan.FromMilliseconds(RetryBackOffMs * Math.Pow(2, attempt - 1)));

    public static async Task<Dictionary<PelbeFen.Enums.HashAlgorithm, string>> GetFileHashAsync(string filePath, CancellationToken cancellationToken)
    {
        async Task<Dictionary<PelbeFen.Enums.HashAlgorithm, string>> ComputeHashes(CancellationToken ct)
        {
            // FileShare.Read fails with IOException while another process holds the file for
            // writing, which the policy then retries.
            using var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read,
                FileShare.Read, 4096, useAsync: true);

            var (sha1Hash, sha256Hash) = await CalculateFileHashesAsync(fileStream, ct);

            // Both hex forms are lowercase without dashes. The SCUP digest is the Base64 of the
            // SHA-1 bytes.
            var hexSha1 = BitConverter.ToString(sha1Hash).Replace("-", string.Empty).ToLowerInvariant();
            var hexSha256 = BitConverter.ToString(sha256Hash).Replace("-", string.Empty).ToLowerInvariant();
            var base64Sha1 = Convert.ToBase64String(sha1Hash);

            return new() {
                { PelbeFen.Enums.HashAlgorithm.SHA256, hexSha256 },
                { PelbeFen.Enums.HashAlgorithm.SHA1, hexSha1 },
                { PelbeFen.Enums.HashAlgorithm.SCUPDigest, base64Sha1 }
            };
        }

        return await _hashRetryPolicy.ExecuteAsync(ComputeHashes, cancellationToken).ConfigureAwait(false);
    }

    private static async Task<(byte[] Sha1, byte[] Sha256)> CalculateFileHashesAsync(Stream stream, CancellationToken cancellationToken)
    {
        // Rewinding makes the digest cover the whole stream, so the stream must be seekable.
        stream.Position = 0;

        using var sha1 = System.Security.Cryptography.IncrementalHash.CreateHash(System.Security.Cryptography.HashAlgorithmName.SHA1);
        using var sha256 = System.Security.Cryptography.IncrementalHash.CreateHash(System.Security.Cryptography.HashAlgorithmName.SHA256);

        // The rented array may be larger than 128 KB; reads use its full length, and it is
        // returned to the pool even if a read throws.
        var buffer = ArrayPool<byte>.Shared.Rent(BufferSize);
        try
        {
            int bytesRead;

            while ((bytesRead = await stream.ReadAsync(buffer, 0, buffer.Length, cancellationToken)) > 0)
            {
                sha1.AppendData(buffer, 0, bytesRead);
                sha256.AppendData(buffer, 0, bytesRead);
            }

            // The two digests are 20 and 32 bytes long.
            return (sha1.GetHashAndReset(), sha256.GetHashAndReset());
        }
        finally
        {
            ArrayPool<byte>.Shared.Return(buffer);
        }
    }

    public static bool IsCatalogURL(string catalogUrl)
    {
        if (string.IsNullOrWhiteSpace(catalogUrl)) return false;

        // Known catalog download base URLs
        string[] knownCatalogUrls =
        [
                "https://catalog.example/scupcatalog/apis/subscriber_download.php?id=",
                "https://api.catalog.example/subscriber_download.php?id=",
                "https://us-staging-api.catalog-staging.example/subscriber_download.php?id=",
            ];

        foreach (var knownUrl in knownCatalogUrls)
        {
            if (catalogUrl.StartsWith(knownUrl, StringComparison.InvariantCultureIgnoreCase))
            {
                // A base that matches but has a suffix of the wrong length moves on to the next
                // base instead of failing. For example, a 60-character base requires an
                // 80-character URL.
                if (catalogUrl.Length != knownUrl.Length + 20) continue;

                var licenceKey = catalogUrl.Substring(knownUrl.Length, 20);
                // The first base with a 20-character suffix decides the result.
                return TordeNia.Licensing.License.IsLicenseKeyWellformed(licenceKey);
            }
        }
        return false;
    }
}
