/*
 * Decides whether a signed file, or the TLS certificate of one of a fixed set of hosts, is
 * accepted, using a two-step Green-then-Yellow check backed by a remembered security level for
 * each identifier. ValidateFileSignature and ValidateServerCertificate both pass into
 * ValidateCertificateOrFile, which calls ValidateAndReport, which calls ValidateCertificate; the
 * last one hands the period, chain, subject and issuer checks to the injected service. Once an
 * identifier has passed at Green, any later failure is refused outright. A Yellow pass is accepted
 * only when a registry override value is set or, for files, when the only chain failures are
 * unreachable revocation checks. Failures are logged, throttled per error text for 24 hours, and
 * sent as telemetry and as a published event; the upload runs inside the base class toggle, which
 * lifts pinning and holds file validation until the upload is done.
 */
using AlroRex;
using AlroRex.Services.Interfaces;
using Polly;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Repositories.Interfaces;
using TallaLin.Interfaces;
using PelbeFen;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using AlroRex.Events;
using Newtonsoft.Json;
using TordeNia.Telemetry;
using System.Net.Security;

namespace AlroRex
{
    /// <summary>
    /// Summary:
    ///     Responsible for performing certificate pinning validation or file signature validation.
    /// </summary>
    public class CertificateValidationManager : BaseCertificateValidator, ICertificateValidationManager
    {
        /// <summary>
        /// Carries out the individual checks (validity period, chain, subject CN, issuer). This
        /// class only combines their results and error texts.
        /// </summary>
        protected readonly ICertificateValidationService _certificateValidationService;
        protected readonly ICoreSettingsRepository _coreSettingsRepository;
        /// <summary>
        /// Reads and deletes the override values under LocalMachine.
        /// </summary>
        protected readonly IRegistry _velverenRegistry;
        /// <summary>
        /// Used only by the telemetry senders, to get a proxy for the Uploader.
        /// </summary>
        protected readonly IFactory<IWebProxy> _proxyFactory;
        protected readonly IEventAggregator _eventAggregator;
        protected readonly IUsageService _usageService;

        /// <summary>
        /// Per-instance throttle used by ShouldProcessError, mapping error text to the UTC time it
        /// was last sent. It is separate from the static dictionary in the base class, so an error
        /// must pass both 24-hour checks before it is uploaded.
        /// </summary>
        private readonly ConcurrentDictionary<string, DateTime> _lastErrorTelemetrySent = new ConcurrentDictionary<string, DateTime>();
        /// <summary>
        /// Only TLS requests whose host exactly matches one of these entries, ignoring case, get
        /// pinning. Any other subdomain falls back to the plain policy-error check.
        /// </summary>
        private static readonly string[] domainsToValidate = { "rallatix.com", "api.rallatix.com" };
        /// <summary>
        /// Serialises registry reads and deletes. ResetOverride calls IsOverrideEnabled while it
        /// already holds this lock; that works because C# locks are re-entrant on the same thread.
        /// </summary>
        protected readonly object _registryLock = new object();

        /// <summary>
        /// The LocalMachine value for this name, or for the TLS name below, must be exactly 1 to
        /// let a Yellow-level result be accepted for files or for TLS respectively.
        /// </summary>
        public const string FileRegistryValueName = "InsecureFileCertValidation";
        public const string TlsRegistryValueName = "InsecureTlsCertValidation";

        /// <summary>
        /// Remembered level per host and per file path. Entries start as Red, become Green after a
        /// full pass and Yellow after an accepted override. Nothing removes them, so the state
        /// lasts as long as the instance.
        /// </summary>
        private readonly ConcurrentDictionary<string, SecurityLevel> domainSecurityLevels = new ConcurrentDictionary<string, SecurityLevel>();
        private readonly ConcurrentDictionary<string, SecurityLevel> fileSecurityLevels = new ConcurrentDictionary<string, SecurityLevel>();

        public CertificateValidationManager(
            IRegistry registry,
            ICertificateValidationService certificateValidator,
            ICoreSettingsRepository coreSettingsRepository,
            IFactory<IWebProxy> proxyFactory,
            IEventAggregator eventAggregator,
            IUsageService usageService,
            VelverenLogger logger) : base(logger)
        {
            _velverenRegistry = registry;
            _certificateValidationService = certificateValidator;
            _coreSettingsRepository = coreSettingsRepository;
            _proxyFactory = proxyFactory;
            _eventAggregator = eventAggregator;
            _usageService = usageService;
            _logger.LogDebug("CertificateValidationManager initialized.");
        }

        public override bool ValidateFileSignature(string filePath)
        {
            // The base toggle resets this event while a telemetry upload runs with pinning
            // removed, so file validation waits here until that window closes.
            _resetEvent.Wait();
            // Check if the file path is valid
            if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath))
            {
                // A null, blank or missing path is rejected before any native call is made.
                _logger.LogError("File does not exist - unable to perform certificate validation: " + filePath);
                return false;
            }

            // Verify the embedded signature itself before validating the certificate.
            int verifyResult = WinTrustNative.VerifyEmbeddedSignature(filePath);
            // When IsHardSignatureFailure classifies the WinVerifyTrust result as a hard failure,
            // the file is rejected without any certificate checks. Any other result carries on to
            // the explicit checks below.
            if (WinTrustNative.IsHardSignatureFailure(verifyResult))
            {
                // Casting to uint before formatting with X8 prints a negative result code as eight
                // hex digits, with no minus sign.
                _logger.LogError($"WinVerifyTrust rejected signed file content before certificate validation: {filePath} returned 0x{(uint)verifyResult:X8}");
                return false;
            }

            // Get the signing certificate from the file for explicit certificate and chain validation.
            X509Certificate certificate = X509Certificate.CreateFromSignedFile(filePath);
            if (certificate == null)
            {
                _logger.LogError("Failed to get certificate from signed file: " + filePath);
                return false;
            }

            // Pull the certificate chain (including intermediate/CA certificates) out of the
            // signed file so they can be supplied to the chain policy below.
            X509Certificate2Collection extraStore = GetEmbeddedSignatureCertificates(filePath);

            // The finally block disposes every embedded certificate even if validation throws. The
            // chain itself is disposed by the using block.
            try
            {
                using (var chain = new X509Chain())
                {
                    // Supply the certificates embedded in the file signature to the chain.
                    chain.ChainPolicy.ExtraStore.AddRange(extraStore);

                    // No TLS handshake takes place for a file, so SslPolicyErrors.None is passed.
                    // isTlsValidation false selects the file override value and allows the
                    // revocation-unreachable exception.
                    return ValidateCertificateOrFile(filePath, certificate, chain, SslPolicyErrors.None, fileSecurityLevels, false);
                }
            }
            finally
            {
                foreach (X509Certificate2 embeddedCertificate in extraStore)
                {
                    embeddedCertificate.Dispose();
                }
            }
        }

        /// <summary>
        /// Summary:
        ///     Reads the certificates (including intermediate/CA certificates) embedded in the
        ///     digital signature of the specified file so they can be supplied to the certificate
        ///     chain policy. Returns an empty collection when the file has no embedded certificates.
        /// </summary>
        /// <param name="filePath">The path to the signed file.</param>
        /// <returns>The certificates embedded in the file signature.</returns>
        internal X509Certificate2Collection GetEmbeddedSignatureCertificates(string filePath)
        {
            // Stays empty when Import throws, so the caller always gets a collection it can
            // enumerate and dispose.
            var certificates = new X509Certificate2Collection();

            try
            {
                certificates.Import(filePath);
                _logger.LogDebug($"Loaded {certificates.Count} certificate(s) embedded in the signature of {filePath}");
            }
            catch (CryptographicException ex)
            {
                // Not all files carry an embedded certificate store. Log at debug
                // and continue with an empty collection.
                _logger.LogDebug($"Unable to read embedded signature certificates from {filePath}: {ex.Message}");
            }

            // The caller owns the returned certificates and must dispose them, as
            // ValidateFileSignature does in its finally block.
            return certificates;
        }

        /// <summary>
        /// In RELEASE builds the base class adds this as the process-wide ServicePointManager
        /// callback, so it runs for each TLS handshake made through ServicePointManager while
        /// pinning is configured.
        /// </summary>
        public override bool ValidateServerCertificate(object request, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            WaitForCertPinningToggle();

            // A null sender is rejected even when the handshake reported no policy errors.
            if (request == null)
            {
                return false;
            }

            // Only an HttpWebRequest sender exposes the host here. Any other sender type gets only
            // the default policy-error check.
            if (request is HttpWebRequest httpWebRequest)
            {
                string domain = httpWebRequest.RequestUri.Host;
                if (domainsToValidate.Contains(domain, StringComparer.OrdinalIgnoreCase))
                {
                    // isTlsValidation true selects the TLS override value and turns off the
                    // revocation-unreachable exception.
                    return ValidateCertificateOrFile(domain, certificate, chain, sslPolicyErrors, domainSecurityLevels, true);
                }
                else
                {
                    return sslPolicyErrors == SslPolicyErrors.None;
                }
            }
            else
            {
                return sslPolicyErrors == SslPolicyErrors.None;
            }
        }

        public bool ValidateCertificateOrFile(
            string identifier,
            X509Certificate certificate,
            X509Chain chain,
            SslPolicyErrors sslPolicyErrors,
            ConcurrentDictionary<string, SecurityLevel> securityLevels,
            bool isTlsValidation)
        {
            // GetOrAdd seeds Red for an identifier seen for the first time. The local copy is
            // taken before this call's checks, so the Green test below reflects earlier calls
            // only.
            var securityLevel = securityLevels.GetOrAdd(identifier, SecurityLevel.Red);

            //When the certificate is valid at the Green/Default Level, return True
            if (ValidateAndReport(identifier, certificate, chain, sslPolicyErrors, SecurityLevel.Green, isTlsValidation))
            {
                // Green is sticky: from now on, a failure at Green for this identifier is refused
                // without trying Yellow.
                securityLevels[identifier] = SecurityLevel.Green;
                // A clean pass deletes the matching override value, so after one fully valid
                // result an earlier override no longer rescues later Yellow-only results.
                ResetOverride(isTlsValidation);
                return true;
            }

            // For file validation, chain failures caused only by an unreachable revocation
            // endpoint allow the Yellow level to be accepted.
            bool revocationUnreachable = !isTlsValidation && CheckRevocationUnreachable(chain);
            string infoMessage = "Certificate for " + identifier + " failed validation. Please see https://rallatix.com/ui-doc-certvalidation for more information and troubleshooting tips.";
            string warnMessage = "Certificate for " + identifier + " validated with warnings. Please see https://rallatix.com/ui-doc-certvalidation for more information and troubleshooting tips.";

            // If the file has Green level and it has failed validation, return False
            if (securityLevel == SecurityLevel.Green)
            {
                _logger.LogError(infoMessage);
                return false;
            }
            else
            {
                // Attempt to validate as Yellow Level
                if (ValidateAndReport(identifier, certificate, chain, sslPolicyErrors, SecurityLevel.Yellow, isTlsValidation))
                {
                    // For example, a Yellow pass with registry value 1 is accepted. A file whose
                    // only chain failures are RevocationStatusUnknown is also accepted with value
                    // 0. A TLS Yellow pass with value 0 is refused.
                    if (IsOverrideEnabled(isTlsValidation) || revocationUnreachable)
                    {
                        securityLevels[identifier] = SecurityLevel.Yellow;
                        _logger.LogWarning(warnMessage);
                        return true;
                    }
                    else
                    {
                        // When Override setting is Disabled (the safe default), return False
                        _logger.LogError(infoMessage);
                        return false;
                    }
                }
                else
                {
                    _logger.LogError(infoMessage);
                    return false;
                }
            }
        }

        /// <summary>
        /// Every non-empty error is logged. Telemetry and the event go out only when
        /// ShouldProcessErrorNow allows, which is once per 24 hours per exact error text, shared
        /// across all instances. An error can come with a true result, because ValidateCertificate
        /// joins messages whatever the outcome.
        /// </summary>
        private bool ValidateAndReport(string identifier, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors, SecurityLevel level, bool isTlsValidation)
        {
            bool isValid = ValidateCertificate(chain, certificate, sslPolicyErrors, level, out string error);

            if (!string.IsNullOrWhiteSpace(error))
            {
                _logger.LogError($"An error occurred while attempting to validate the {(isTlsValidation ? "TLS " : string.Empty)}certificate for {identifier} with error: {error}");

                if (ShouldProcessErrorNow(error))
                {
                    // Worked out here as well because this method also runs for the Green attempt,
                    // before ValidateCertificateOrFile has computed its own value.
                    bool revocationUnreachable = !isTlsValidation && CheckRevocationUnreachable(chain);
                    SendErrorTelemetry(identifier, certificate, error, level, isTlsValidation, revocationUnreachable);

                    // With no aggregator, no event is published; the logging and telemetry above
                    // still happen.
                    _eventAggregator?.Publish(new CertValidationEvent
                    {
                        Error = $"Failed to validate certificate for {identifier} with error: {error}",
                        Identifier = identifier
                    });
                }
            }

            return isValid;
        }

        /// <summary>
        /// Summary:
        ///     Reduces a certificate-validation identifier to a target name so repeated
        ///     failures for the same file name are grouped together in telemetry.
        /// </summary>
        private static string GetTelemetryTargetKey(string identifier, bool isTlsValidation)
        {
            // A null or blank identifier gives the key "Unknown".
            if (string.IsNullOrWhiteSpace(identifier))
            {
                return "Unknown";
            }

            // TLS identifiers are already hostnames.
            if (isTlsValidation)
            {
                return identifier.Trim();
            }

            // File identifiers can be full paths. Bucket by the file leaf name.
            try
            {
                // For example, "C:\app\tool.exe" gives "tool.exe". A path ending in a separator
                // gives an empty name, so the trimmed full identifier is used. If GetFileName
                // throws, the catch below does the same.
                string fileName = Path.GetFileName(identifier);
                return !string.IsNullOrWhiteSpace(fileName) ? fileName : identifier.Trim();
            }
            catch
            {
                return identifier.Trim();
            }
        }

        private void SendErrorTelemetry(string identifier, X509Certificate certificate, string error, SecurityLevel level, bool isTlsValidation, bool isRevocationUnreachable)
        {
            string targetKey = GetTelemetryTargetKey(identifier, isTlsValidation);

            // Serialised below into one JSON string, so all these fields travel as a single
            // additional-property value.
            var properties = new Dictionary<string, object>
            {
                { "ValidationType", isTlsValidation ? "TLS" : "File" },
                { "SecurityLevel", level.ToString() },
                { "RevocationUnreachable", isRevocationUnreachable },
                { "Identifier", identifier ?? string.Empty },
                { "Error", error ?? string.Empty },
                { "Timestamp", DateTime.UtcNow.ToString("o") }
            };

            // Skips certificates with no native handle. Subject and Issuer are read inside a try,
            // so a failed read only drops those two fields.
            if (certificate != null && certificate.Handle != IntPtr.Zero)
            {
                try
                {
                    if (!string.IsNullOrEmpty(certificate.Subject))
                    {
                        properties["CertificateSubject"] = certificate.Subject;
                    }

                    if (!string.IsNullOrEmpty(certificate.Issuer))
                    {
                        properties["CertificateIssuer"] = certificate.Issuer;
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogDebug($"Could not read subject/issuer from certificate: {ex.Message}");
                }
            }

            // For example, a file failure for "C:\x\setup.exe" is stored under
            // "CertValidation.setup.exe", so copies of the same file in different folders share a
            // key.
            var additionalProperties = new Dictionary<string, string> { { "CertValidation." + targetKey, JsonConvert.SerializeObject(properties) } };

            // The two senders differ only in which usage field receives the error text.
            if (isTlsValidation)
            {
                SendCertPinningErrorTelemetry(error, additionalProperties);
            }
            else
            {
                SendSignatureValidationErrorTelemetry(error, additionalProperties);
            }
        }

        /// <summary>
        /// Policy errors, and then the validity period, each end the check early. After that the
        /// chain, subject and issuer checks all run, so every one of their error messages can be
        /// collected.
        /// </summary>
        public bool ValidateCertificate(X509Chain chain, X509Certificate certificate, SslPolicyErrors sslPolicyErrors, SecurityLevel level, out string error)
        {
            error = null;

            try
            {
                // Perform initial validation
                if (sslPolicyErrors != SslPolicyErrors.None)
                {
                    error = $"SSL policy errors: {sslPolicyErrors}";
                    return false;
                }

                // Reuses the object when it is already an X509Certificate2; otherwise wraps it in
                // a new one.
                var certificate2 = certificate as X509Certificate2 ?? new X509Certificate2(certificate);

                if (!_certificateValidationService.IsWithinValidityPeriod(certificate2, out error))
                {
                    return false;
                }

                // Perform checks
                bool isChainValid = _certificateValidationService.IsChainValid(chain, certificate2, level, out string chainError);
                bool isSubjectApproved = _certificateValidationService.IsCNApproved(certificate2, out string subjectError);
                bool isIssuerApproved = _certificateValidationService.IsIssuerApproved(chain, out string issuerError);

                // Combine non-empty error messages
                var validationMessages = new List<string>(3);

                // For example, chain error "A", no subject error and issuer error "B" give "A; B".
                // When none of the three reports anything, error keeps whatever
                // IsWithinValidityPeriod wrote to it.
                if (!string.IsNullOrWhiteSpace(chainError)) validationMessages.Add(chainError);
                if (!string.IsNullOrWhiteSpace(subjectError)) validationMessages.Add(subjectError);
                if (!string.IsNullOrWhiteSpace(issuerError)) validationMessages.Add(issuerError);

                if (validationMessages.Count > 0)
                {
                    error = string.Join("; ", validationMessages);
                }

                return isChainValid && isSubjectApproved && isIssuerApproved;
            }
            catch (Exception ex)
            {
                // Any exception, including one from building the X509Certificate2, becomes a false
                // result with the exception message as the error.
                error = ex.Message;
                _logger.LogException("during certificate validation", ex);
                return false;
            }
        }

        /// <summary>
        /// Determines whether certificate-chain validation failures were caused by a revocation
        /// check that could not be completed rather than an actual revoked or otherwise untrusted
        /// certificate.
        /// <para>
        /// Returns <c>true</c> only when at least one chain status is
        /// <see cref="X509ChainStatusFlags.RevocationStatusUnknown"/> or
        /// <see cref="X509ChainStatusFlags.OfflineRevocation"/>, and no chain status carries
        /// any other failure flag.
        /// </para>
        /// </summary>
        /// <param name="chain">The X509 certificate chain (or <c>null</c> when no chain is available).</param>
        /// <returns><c>true</c> only when every chain failure is revocation-unavailability; otherwise <c>false</c>.</returns>
        public static bool IsRevocationUnreachable(X509Chain chain)
        {
            // A null chain or an empty status list has no failures to explain, so it never counts
            // as revocation-unreachable.
            if (chain == null || chain.ChainStatus == null || chain.ChainStatus.Length == 0)
            {
                return false;
            }

            return IsRevocationUnreachable(chain.ChainStatus);
        }

        /// <summary>
        /// Determines whether the supplied chain status array consists only of revocation-related
        /// failures that are caused by the revocation check being unavailable. See
        /// <see cref="IsRevocationUnreachable(X509Chain)"/> for the full rules.
        /// </summary>
        /// <param name="chainStatuses">The X509 chain status results to evaluate.</param>
        /// <returns><c>true</c> only when every chain failure is revocation-unavailability; otherwise <c>false</c>.</returns>
        public static bool IsRevocationUnreachable(X509ChainStatus[] chainStatuses)
        {
            if (chainStatuses == null || chainStatuses.Length == 0)
            {
                return false;
            }

            bool hasRevocationUnavailabilityStatus = false;
            const X509ChainStatusFlags revocationReachabilityFlags = X509ChainStatusFlags.RevocationStatusUnknown |
                                                                    X509ChainStatusFlags.OfflineRevocation;
            // The bitwise complement of the two revocation flags, used to detect any other failure
            // bit set on the same status entry.
            const X509ChainStatusFlags networkAvailabilityOrTrustFlags = ~(X509ChainStatusFlags.RevocationStatusUnknown |
                                                                          X509ChainStatusFlags.OfflineRevocation);

            foreach (var status in chainStatuses)
            {
                // NoError is zero, so entries with no failure are skipped.
                if (status.Status == X509ChainStatusFlags.NoError)
                {
                    continue;
                }

                // Traced examples: [RevocationStatusUnknown, OfflineRevocation] returns true;
                // [RevocationStatusUnknown | NotTimeValid] returns false at the check below;
                // [PartialChain] returns false; a list holding only NoError returns false at the
                // end.
                if ((status.Status & revocationReachabilityFlags) != 0)
                {
                    var nonRevocationFailures = status.Status & networkAvailabilityOrTrustFlags;

                    // A status that combines revocation unavailability with another trust/signature
                    // failure indicates the certificate genuinely cannot be trusted.
                    if (nonRevocationFailures != 0)
                    {
                        return false;
                    }

                    hasRevocationUnavailabilityStatus = true;
                    continue;
                }

                // Any other failure reported on the chain means this is not a
                // revocation-unavailability case.
                return false;
            }

            return hasRevocationUnavailabilityStatus;
        }

        /// <summary>
        /// Virtual seam that determines whether the current certificate-chain failure was
        /// caused by an unreachable revocation endpoint (see <see cref="IsRevocationUnreachable(X509Chain)"/>).
        /// </summary>
        /// <param name="chain">The X509 certificate chain (or <c>null</c> when no chain is available).</param>
        /// <returns><c>true</c> only when the chain failures are caused by revocation unavailability.</returns>
        protected virtual bool CheckRevocationUnreachable(X509Chain chain)
        {
            return IsRevocationUnreachable(chain);
        }

        private bool IsOverrideEnabled(bool isTlsValidation)
        {
            try
            {
                lock (_registryLock)
                {
                    string valueName = ResolveOverrideRegistryValueName(isTlsValidation);
                    // An absent value reads as "0".
                    string isOverrideEnabled = _velverenRegistry.GetRegistryValueOrDefault(valueName, "0", PelbeFen.Enums.RegistryBaseKey.LocalMachine);
                    // Only exactly 1 enables the override; "2" gives false. A non-numeric value
                    // makes int.Parse throw, which the catch below turns into false.
                    return (int.Parse(isOverrideEnabled) == 1);
                }
            }
            catch (System.Exception ex)
            {
                // Any failure reading the registry counts as the override being disabled.
                _logger.LogException("while reading override setting from registry", ex);
            }

            return false;
        }

        private void ResetOverride(bool isTlsValidation)
        {
            try
            {
                lock (_registryLock)
                {
                    // The value is deleted only when it currently enables the override, so an
                    // absent, "0" or unparseable value is left in place.
                    if (IsOverrideEnabled(isTlsValidation))
                    {
                        _velverenRegistry.DeleteRegistryValue(ResolveOverrideRegistryValueName(isTlsValidation), PelbeFen.Enums.RegistryBaseKey.LocalMachine);
                    }
                }
            }
            catch (System.Exception ex)
            {
                // A failure is only logged; it never changes the true result returned by
                // ValidateCertificateOrFile.
                _logger.LogException($"while resetting {ResolveOverrideRegistryValueName(isTlsValidation)} override setting in registry", ex);
            }
        }

        private static string ResolveOverrideRegistryValueName(bool isTlsValidation)
        {
            return isTlsValidation ? TlsRegistryValueName : FileRegistryValueName;
        }

        protected void SendSignatureValidationErrorTelemetry(string digitalSignatureError, Dictionary<string, string> additionalProperties = null)
        {
            // A second 24-hour throttle, on top of the one in ValidateAndReport.
            if (!ShouldProcessError(digitalSignatureError))
            {
                return;
            }

            // The base toggle lets only one upload run at a time. It removes the pinning callback
            // (in RELEASE builds), so the upload's own handshake is not judged by
            // ValidateServerCertificate. It also makes ValidateFileSignature wait until the action
            // finishes.
            ToggleAllowInsecureCertificates(() =>
            {
                try
                {
                    _logger.LogError(digitalSignatureError);
                    var coreSettings = _coreSettingsRepository.GetCoreSettings();
                    var proxy = _proxyFactory.CreateInstance();
                    var uploader = new Uploader(proxy);
                    // Uses an empty license key when the settings or the key are null.
                    var usage = new PublisherUsage(coreSettings?.LicenseKey ?? string.Empty)
                    {
                        SignatureValidationError = digitalSignatureError
                    };

                    if (additionalProperties != null)
                    {
                        // Creates the dictionary only when the usage object has none; a supplied
                        // key replaces any existing entry with the same key.
                        usage.AdditionalProperties ??= new Dictionary<string, string>();
                        foreach (var prop in additionalProperties)
                        {
                            usage.AdditionalProperties[prop.Key] = prop.Value;
                        }
                    }

                    // Blocks on both sends in order, details first. If the first throws, the
                    // second is skipped and the exception is logged by the catch below.
                    _usageService.SendUsageDetailsAsync(usage).GetAwaiter().GetResult();
                    _usageService.SendUsageAsync(usage).GetAwaiter().GetResult();
                }
                catch (System.Exception ex)
                {
                    _logger.LogException("while sending certificate pinning telemetry", ex);
                }
            });
        }

        protected void SendCertPinningErrorTelemetry(string certPinningError, Dictionary<string, string> additionalProperties = null)
        {
            // Same flow as the signature sender, but the error goes into CertPinningError.
            if (!ShouldProcessError(certPinningError))
            {
                return;
            }

            ToggleAllowInsecureCertificates(() =>
            {
                try
                {
                    _logger.LogError(certPinningError);
                    var coreSettings = _coreSettingsRepository.GetCoreSettings();
                    var proxy = _proxyFactory.CreateInstance();
                    var uploader = new Uploader(proxy);
                    var usage = new PublisherUsage(coreSettings?.LicenseKey ?? string.Empty)
                    {
                        CertPinningError = certPinningError
                    };

                    if (additionalProperties != null)
                    {
                        usage.AdditionalProperties ??= new Dictionary<string, string>();
                        foreach (var prop in additionalProperties)
                        {
                            usage.AdditionalProperties[prop.Key] = prop.Value;
                        }
                    }

                    _usageService.SendUsageDetailsAsync(usage).GetAwaiter().GetResult();
                    _usageService.SendUsageAsync(usage).GetAwaiter().GetResult();
                }
                catch (System.Exception ex)
                {
                    _logger.LogException("while sending certificate pinning telemetry", ex);
                }
            });
        }

        private bool ShouldProcessError(string certPinningError)
        {
            // For example, the first call for "X" records the current time and returns true. A
            // repeat within 24 hours returns false. After 25 hours the time is overwritten and the
            // call returns true again.
            if (_lastErrorTelemetrySent.TryGetValue(certPinningError, out var lastSent))
            {
                if (lastSent > DateTime.UtcNow.AddHours(-24))
                {
                    return false;
                }
            }
            _lastErrorTelemetrySent[certPinningError] = DateTime.UtcNow;
            return true;
        }

        /// <summary>
        /// Red (0) is the seed for identifiers not yet validated. Only Yellow and Green are stored
        /// after an accepted result, and only Green blocks the Yellow retry.
        /// </summary>
        public enum SecurityLevel
        {
            Red,
            Yellow,
            Green
        }
    }
}
