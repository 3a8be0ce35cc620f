/*
 * Checks a downloaded payload against the digest published in the catalog. MatchesCatalogDigest
 * applies its checks in order: a missing expected digest passes, an unusable placeholder fails, a
 * missing or empty file fails, and only then is a digest computed and compared. Each failing case
 * sets a human-readable reason. ComputeDigest chooses between the VelverenSecurity SHA-256 routine
 * and its default digest routine.
 */
using System;
using System.IO;
using System.Net.Http;
using velveren.Logger;
using velveren.Logger.Extensions;
using CylaTra;

namespace AlroRex.Net
{
    public static class PayloadVerifier
    {
        /// <summary>
        /// IsVerifiableDigest compares this marker ignoring case, unlike the sentinel.
        /// </summary>
        public const string MissingCatalogDigest = "UNKNOWN";

        // Placeholder digest (Base64 of 20 zero bytes) that the external catalog publishes when no real
        // digest is available for a package. It can never match a real payload, so it is not verifiable.
        public const string UnverifiableDigestSentinel = "AAAAAAAAAAAAAAAAAAAAAAAAAAA=";

        /// <summary>
        /// A randomByteCount of zero or less selects the overload that takes only the path, while a
        /// positive count is passed through. Any algorithm value other than Sha256 goes to
        /// GetDigest.
        /// </summary>
        public static string ComputeDigest(string filePath, int randomByteCount,
            DigestAlgorithm algorithm = DigestAlgorithm.Sha1)
        {
            if (algorithm == DigestAlgorithm.Sha256)
            {
                return randomByteCount <= 0
                    ? VelverenSecurity.GetSha256Digest(filePath)
                    : VelverenSecurity.GetSha256Digest(filePath, randomByteCount);
            }

            return randomByteCount <= 0
                ? VelverenSecurity.GetDigest(filePath)
                : VelverenSecurity.GetDigest(filePath, randomByteCount);
        }

        public static bool IsVerifiableDigest(string digest)
        {
            // Example: "unknown" is rejected because the marker check ignores case, whereas the
            // sentinel is rejected only on an exact ordinal match.
            return !string.IsNullOrEmpty(digest) &&
                   !string.Equals(digest, MissingCatalogDigest, StringComparison.OrdinalIgnoreCase) &&
                   !string.Equals(digest, UnverifiableDigestSentinel, StringComparison.Ordinal);
        }

        public static bool MatchesCatalogDigest(PayloadFile payload, string filePath, out string failureReason)
        {
            if (payload == null)
            {
                throw new ArgumentNullException(nameof(payload));
            }

            failureReason = string.Empty;
            // An absent expected digest means there is nothing to compare, so it counts as a match
            // and failureReason stays empty.
            if (string.IsNullOrEmpty(payload.ExpectedDigest))
            {
                return true;
            }

            if (!IsVerifiableDigest(payload.ExpectedDigest))
            {
                failureReason = "the external catalog published no usable hash for this app, so the payload cannot be verified.";
                return false;
            }

            FileInfo fileInfo = new FileInfo(filePath);
            // Refresh makes Exists and Length reflect the disk at this moment.
            fileInfo.Refresh();
            if (!fileInfo.Exists)
            {
                failureReason = "[" + fileInfo.Name + "] is missing.";
                return false;
            }

            if (fileInfo.Length == 0)
            {
                failureReason = "[" + fileInfo.Name + "] is empty.";
                return false;
            }

            // Uses the payload's own RandomByteCount and algorithm so the digest is computed the
            // same way it was published.
            string actualDigest = ComputeDigest(filePath, payload.RandomByteCount, payload.ExpectedDigestAlgorithm);
            // Passing false makes the comparison case-sensitive, so the two digests must also
            // agree in letter case.
            if (string.Compare(payload.ExpectedDigest, actualDigest, false) == 0)
            {
                return true;
            }

            // The reason includes both digests, the algorithm and the file length, so a mismatch
            // can be diagnosed from the log alone.
            failureReason =
                $"[{fileInfo.Name}] does not match the digest published in the catalog. " +
                $"Expected [{payload.ExpectedDigest}] ({payload.ExpectedDigestAlgorithm}), got [{actualDigest}] over {fileInfo.Length} bytes.";
            return false;
        }
    }
}
