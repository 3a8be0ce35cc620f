using System;
using System.IO;
using CylaTra;

namespace AlroRex.Net;

/// <summary>
/// Shared catalog-digest computation and verification for downloaded payloads.
/// </summary>
public static class PayloadVerifier
{
    /// <summary>
    /// External catalogs may provide "UNKNOWN" when no usable hash is available.
    /// Treat that as unverifiable rather than as a normal mismatch.
    /// </summary>
    public const string MissingCatalogDigest = "UNKNOWN";

    /// <summary>
    /// Some catalog sources publish 20 zero bytes encoded as Base64 to mean "no usable digest".
    /// Real verified digests are expected to differ from this sentinel.
    /// </summary>
    public const string UnverifiableDigestSentinel = "AAAAAAAAAAAAAAAAAAAAAAAAAAA=";

    /// <summary>
    /// Compute the cached-payload digest over a file, honouring the entry's algorithm and salt.
    /// A salt of zero (or less) degenerates to a digest of the whole file.
    /// </summary>
    public static string ComputeDigest(string filePath, int randomByteCount,
        DigestAlgorithm algorithm = DigestAlgorithm.Sha1)
    {
        if (algorithm == DigestAlgorithm.Sha256)
        {
            return randomByteCount > 0
                ? VelverenSecurity.GetSha256Digest(filePath, randomByteCount)
                : VelverenSecurity.GetSha256Digest(filePath);
        }

        return randomByteCount > 0
            ? VelverenSecurity.GetDigest(filePath, randomByteCount)
            : VelverenSecurity.GetDigest(filePath);
    }

    /// <summary>
    /// True when the digest is a usable hash rather than a "no digest published" marker.
    /// </summary>
    public static bool IsVerifiableDigest(string digest) =>
        !string.IsNullOrEmpty(digest)
        && !string.Equals(digest, MissingCatalogDigest, StringComparison.OrdinalIgnoreCase)
        && !string.Equals(digest, UnverifiableDigestSentinel, StringComparison.Ordinal);

    /// <summary>
    /// Verify the on-disk payload against <see cref="PayloadFile.ExpectedDigest"/>.
    /// Returns true when no digest is pinned (nothing to verify against) or when the digest matches.
    /// On failure, <paramref name="failureReason"/> describes the discrepancy for diagnostics.
    /// </summary>
    public static bool MatchesCatalogDigest(PayloadFile payload, string filePath, out string failureReason)
    {
        if (payload == null) throw new ArgumentNullException(nameof(payload));

        failureReason = string.Empty;

        if (string.IsNullOrEmpty(payload.ExpectedDigest))
        {
            // Nothing pinned - nothing to verify against.
            return true;
        }

        if (!IsVerifiableDigest(payload.ExpectedDigest))
        {
            // Pinned but the catalog explicitly declared no usable hash. Cannot verify;
            // flag it so the caller can decide how strictly to treat it.
            failureReason = "the external catalog published no usable hash for this app, so the payload cannot be verified.";
            return false;
        }

        var destination = new FileInfo(filePath);
        destination.Refresh();

        if (!destination.Exists)
        {
            failureReason = $"[{destination.Name}] is missing.";
            return false;
        }

        if (destination.Length == 0)
        {
            failureReason = $"[{destination.Name}] is empty.";
            return false;
        }

        var computedDigest = ComputeDigest(filePath, payload.RandomByteCount, payload.ExpectedDigestAlgorithm);
        if (string.Compare(payload.ExpectedDigest, computedDigest, false) == 0)
        {
            return true;
        }

        failureReason = $"[{destination.Name}] does not match the digest published in the catalog. " +
                        $"Expected [{payload.ExpectedDigest}] ({payload.ExpectedDigestAlgorithm}), got [{computedDigest}] over {destination.Length} bytes.";
        return false;
    }
}
