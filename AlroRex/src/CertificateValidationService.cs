/*
 * Checks an X.509 server certificate against separate rules: the subject common name against a
 * fixed list, a chain build whose revocation policy depends on the security level, issuer serial
 * numbers found anywhere in the chain, and the validity dates. Each check returns a bool and
 * reports its reason through an out error string, and this class does not combine them. A
 * successful chain build is remembered in a static, process-wide dictionary keyed by thumbprint
 * and level. While that entry is less than five minutes old, later Green builds for the same key
 * skip online revocation, and a failed build removes the entry.
 */
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography.X509Certificates;

namespace AlroRex
{
    public class CertificateValidationService : ICertificateValidationService
    {
        /// <summary>
        /// Matched case-insensitively in IsCNApproved against the simple name that
        /// GetCNFromCertificate returns.
        /// </summary>
        public static readonly string[] approvedCNs =
        {
            "rallatix.com",
            "RallaTix, LLC",
            "RallaTix LLC"
        };

        /// <summary>
        /// Compared as exact, case-sensitive strings with the hex SerialNumber of every chain
        /// element, the leaf included.
        /// </summary>
        private static readonly string[] approvedIssuerSerialNumbers =
            // https://serverfault.com/questions/978552/what-intermediate-authorities-does-certificate-revocation-checks-need-to-be-ena
            {
                "01678F1FEF882255D8B0A70E6B7BB220", // Microsoft TLS G2 CA 05
                "08AD40B260D29C4C9F5ECDA9BD93AED9", // DigiCert TLS RSA SHA256 2020 CA1 (dev only)
            };

        // Repeat validations for the same endpoint certificate should not re-run CRL building
        // every time during short bursts (telemetry + updates + catalog checks).
        private static readonly TimeSpan _chainValidationCacheTtl = TimeSpan.FromMinutes(5);
        /// <summary>
        /// Shared by all instances and threads; each value is a UTC expiry time for a key shaped
        /// "thumbprint:level".
        /// </summary>
        internal static readonly ConcurrentDictionary<string, DateTime> _validChainExpiryByThumbprint = new ConcurrentDictionary<string, DateTime>();

        private readonly VelverenLogger _logger;

        /// <summary>
        /// The factory is optional; without it _logger stays null and every log call is skipped
        /// through the null-conditional operator.
        /// </summary>
        public CertificateValidationService(ILoggerFactory loggerFactory = null)
        {
            _logger = loggerFactory?.CreateInstance("CertificateValidationService");
        }

        public bool IsCNApproved(X509Certificate2 cert, out string error)
        {
            error = null;

            // A name that cannot be parsed comes back as an empty string, so the certificate is
            // rejected with an empty CN in the message.
            var commonName = GetCNFromCertificate(cert);
            var isApproved = approvedCNs.Contains(commonName, StringComparer.InvariantCultureIgnoreCase);

            if (!isApproved)
            {
                error = $"CN '{commonName}' is not approved";
            }

            return isApproved;
        }

        /// <summary>
        /// Changes the ChainPolicy of the caller's chain before building it. Green without a fresh
        /// cache entry gets online revocation under strict flags, Green with one gets NoCheck under
        /// strict flags, and other levels get NoCheck with unknown-revocation results ignored. For
        /// example, a Green success at 10:00 is cached until 10:05, a call at 10:03 skips
        /// revocation, and a call at 10:06 finds the entry stale and checks online again.
        /// </summary>
        public bool IsChainValid(X509Chain chain, X509Certificate2 cert, CertificateValidationManager.SecurityLevel level,
            out string error)
        {
            error = null;

            var cacheKey = BuildChainCacheKey(cert, level);
            // A null key, which means no usable thumbprint, turns caching off for this call, so
            // Green always checks revocation online.
            var hasValidCachedChain = cacheKey != null && IsChainValidationCached(cacheKey);

            try
            {
                chain.ChainPolicy.RevocationMode = (level != CertificateValidationManager.SecurityLevel.Green || hasValidCachedChain)
                    ? X509RevocationMode.NoCheck
                    : X509RevocationMode.Online;

                chain.ChainPolicy.VerificationFlags =
                    level == CertificateValidationManager.SecurityLevel.Green
                        ? X509VerificationFlags.NoFlag
                        : X509VerificationFlags.IgnoreRootRevocationUnknown
                          | X509VerificationFlags.IgnoreEndRevocationUnknown
                          | X509VerificationFlags.IgnoreCtlSignerRevocationUnknown
                          | X509VerificationFlags.IgnoreCertificateAuthorityRevocationUnknown;
                chain.ChainPolicy.VerificationTime = DateTime.Now;

                if (!chain.Build(cert))
                {
                    // Distinct collapses repeated status lines so that each failure reason appears
                    // once in the error.
                    var chainErrors = chain.ChainStatus
                        .Select(cs => $"{cs.Status}: {cs.StatusInformation}")
                        .Distinct()
                        .ToArray();

                    error = "Chain build failed: " + string.Join(", ", chainErrors);

                    if (cacheKey != null)
                    {
                        // Dropping the entry makes the next Green call run the online revocation
                        // check again.
                        _validChainExpiryByThumbprint.TryRemove(cacheKey, out _);
                    }

                    return false;
                }

                // The entry is written only after a full online check, so a cache hit never
                // extends the five-minute window.
                if (cacheKey != null && !hasValidCachedChain)
                {
                    _validChainExpiryByThumbprint[cacheKey] = DateTime.UtcNow.Add(_chainValidationCacheTtl);
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from setting the policy or building the chain counts as invalid
                // and leaves the cache unchanged.
                error = ex.Message;
                _logger?.LogException("during chain validation", ex);

                return false;
            }
        }

        /// <summary>
        /// The level is part of the key, so a success at a lax level cannot let a later Green call
        /// skip revocation.
        /// </summary>
        private static string BuildChainCacheKey(X509Certificate2 cert, CertificateValidationManager.SecurityLevel level)
        {
            var thumbprint = cert?.Thumbprint;

            if (string.IsNullOrWhiteSpace(thumbprint))
            {
                return null;
            }

            return $"{thumbprint}:{level}";
        }

        /// <summary>
        /// Stale entries are removed only here, when they are looked up, and not by any sweep.
        /// </summary>
        private static bool IsChainValidationCached(string cacheKey)
        {
            if (_validChainExpiryByThumbprint.TryGetValue(cacheKey, out var expiry))
            {
                if (DateTime.UtcNow < expiry)
                {
                    return true;
                }

                _validChainExpiryByThumbprint.TryRemove(cacheKey, out _);
            }

            return false;
        }


        public bool IsIssuerApproved(X509Chain chain, out string error)
        {
            error = null;

            // An empty element list means the chain was never built or the build produced nothing.
            if (chain.ChainElements.Count == 0)
            {
                error = "No chain elements found";
                return false;
            }

            foreach (X509ChainElement chainElement in chain.ChainElements)
            {
                if (approvedIssuerSerialNumbers.Contains(chainElement.Certificate.SerialNumber))
                {
                    return true;
                }
            }

            error = "Issuer is not approved";
            return false;
        }

        public bool IsWithinValidityPeriod(X509Certificate2 cert, out string error)
        {
            error = null;

            // Both comparisons are inclusive and use local time, so a certificate whose NotBefore
            // or NotAfter equals the current time is rejected.
            var isAfter = cert.NotBefore >= DateTime.Now;
            var isBefore = cert.NotAfter <= DateTime.Now;

            if (isBefore || isAfter)
            {
                error = $"Certificate not within validity period - NotBefore: {cert.NotBefore} NotAfter: {cert.NotAfter}";
                return false;
            }

            return true;
        }

        public string GetCNFromCertificate(X509Certificate2 cert)
        {
            try
            {
                // SimpleName gives the subject CN when one is present, and otherwise falls back to
                // another subject name field.
                return cert.GetNameInfo(X509NameType.SimpleName, false);
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error parsing certificate subject", ex);
            }

            return string.Empty;
        }

    }
}
