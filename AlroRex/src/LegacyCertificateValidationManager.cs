/*
 * Replaces the base class's server certificate callback with a narrower check. Only HttpWebRequest
 * requests to two fixed hosts get a common-name check, and every other request passes only if the
 * platform reported no SSL policy errors. Before deciding, it calls the base
 * WaitForCertPinningToggle. Problems found on those hosts are packed into a JSON payload and sent
 * through SendCertPinningErrorTelemetry whenever ShouldProcessErrorNow allows it. A CN mismatch is
 * reported in that payload but does not reject the connection.
 */
using Newtonsoft.Json;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;

namespace AlroRex
{
    public class LegacyCertificateValidationManager : CertificateValidationManager
    {
        /// <summary>
        /// Matched exactly against the lowercased host, so subdomains that are not listed skip the
        /// CN check.
        /// </summary>
        private static readonly string[] domainsToValidate =
        {
            "rallatix.com",
            "api.rallatix.com"
        };

        public LegacyCertificateValidationManager(
            IRegistry velverenRegistry,
            ICertificateValidationService certificateValidator,
            ICoreSettingsRepository coreSettingsRepository,
            IFactory<IWebProxy> proxyFactory,
            IEventAggregator eventAggregator,
            IUsageService usageService,
            VelverenLogger logger) : base(
            velverenRegistry,
            certificateValidator,
            coreSettingsRepository,
            proxyFactory,
            eventAggregator,
            usageService,
            logger)
        {
            _logger.LogDebug("LegacyCertificateValidationManager initialized.");
        }


        /// <summary>
        /// A null request is rejected, and a request that is not HTTP falls back to the platform's
        /// verdict alone.
        /// </summary>
        public override bool ValidateServerCertificate(
            object request,
            X509Certificate certificate,
            X509Chain chain,
            SslPolicyErrors sslPolicyErrors)
        {
            WaitForCertPinningToggle();

            if (request == null)
            {
                return false;
            }
            if (request is not HttpWebRequest)
            {
                return sslPolicyErrors == SslPolicyErrors.None;
            }

            // The host cannot be null here because the type test above already passed.
            var host = (request as HttpWebRequest)?.RequestUri.Host;

            if (!domainsToValidate.Contains(host.ToLower()))
            {
                return sslPolicyErrors == SslPolicyErrors.None;
            }

            var validationError = string.Empty;
            bool processed;

            try
            {
                // Only the single hard-coded name is accepted, not the approvedCNs list. A
                // mismatch sets an error but still leaves processed true, so the connection goes
                // ahead and only telemetry records it.
                if (sslPolicyErrors == SslPolicyErrors.None)
                {
                    var cn = _certificateValidationService.GetCNFromCertificate(
                        new X509Certificate2(certificate));

                    if (cn.Equals("rallatix.com", StringComparison.InvariantCultureIgnoreCase))
                    {
                        processed = true;
                    }
                    else
                    {
                        validationError = $"Failed to validate certificate CN - subject {certificate.Subject} is unexpected";
                        processed = true;
                    }
                }
                else
                {
                    // Any policy error on a pinned host rejects the connection.
                    validationError =
                        $"Failed to validate certificate for {host} with error: {sslPolicyErrors}";

                    processed = false;
                }
            }
            catch (Exception ex)
            {
                // The base exception supplies the message, while the outer exception supplies the
                // type name.
                var exception = ex.GetBaseException();
                var exceptionType = ex.GetType()?.FullName ?? "UnknownExceptionType";

                validationError = $"An error occurred while performing certificate validation: {exception.Message} [{exceptionType}]";
                // After an exception, the connection is accepted only if the platform itself
                // reported no errors.
                processed = sslPolicyErrors == SslPolicyErrors.None;
            }

            // Telemetry is sent only when there is an error message and the base
            // ShouldProcessErrorNow returns true for it.
            if (!string.IsNullOrEmpty(validationError) && ShouldProcessErrorNow(validationError))
            {
                const string validationType = "TLS";
                // These payload fields are fixed, and RevocationUnreachable is reported as false
                // because this path never checks revocation.
                const string securityLevel = "Yellow";

                var telemetryKey = $"CertValidation.{host?.Trim() ?? "Unknown"}";

                var value = new Dictionary<string, object>
                {
                    { "ValidationType", validationType },
                    { "SecurityLevel", securityLevel },
                    { "RevocationUnreachable", false },
                    { "Identifier", host ?? string.Empty },
                    { "Error", validationError },
                    { "Timestamp", DateTime.UtcNow.ToString("o") }
                };

                // A zero handle means there is no underlying certificate to read, and the try
                // block stops a failed Subject or Issuer read from blocking the telemetry.
                if (certificate != null && certificate.Handle != IntPtr.Zero)
                {
                    try
                    {
                        if (!string.IsNullOrEmpty(certificate.Subject))
                        {
                            value["CertificateSubject"] = certificate.Subject;
                        }

                        if (!string.IsNullOrEmpty(certificate.Issuer))
                        {
                            value["CertificateIssuer"] = certificate.Issuer;
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogDebug($"Could not read subject/issuer from certificate: {ex.Message}");
                    }
                }

                // The key is "CertValidation." followed by the trimmed host, and its value is the
                // whole payload serialized as one JSON string.
                var additionalMetadata = new Dictionary<string, string>
                {
                    { telemetryKey, JsonConvert.SerializeObject(value) }
                };

                SendCertPinningErrorTelemetry(validationError, additionalMetadata);
            }

            // A true value here can come with a sent error when the CN did not match.
            return processed;
        }
    }
}
