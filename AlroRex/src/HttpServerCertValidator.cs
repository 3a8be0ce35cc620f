/*
 * Hooks a certificate check into the process-wide ServicePointManager callback, applying default
 * policy to hosts outside a short list and also checking the subject CN for listed hosts. Any
 * failure becomes a message that ShouldSendTelemetry throttles per distinct text to once every 24
 * hours. SendCertPinningErrorTelemetry then logs and uploads that message. Because the upload
 * itself triggers the callback, sending removes the handler while it runs and re-adds it
 * afterwards.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using VellaRix;
using TorvaVel;
using EvriTix;
using PrivoLia;
using UploaderClient = TorvaVel.Uploader;
using TelemetryModels = TordeNia.Telemetry;

namespace AlroRex
{
    public static class HttpServerCertValidator
    {
        /// <summary>
        /// The request host is lower-cased and compared for an exact match, so unlisted subdomains
        /// fall through to default validation.
        /// </summary>
        private static readonly string[] domainsToValidate = {"rallatix.com", "api.rallatix.com"};

        //saves the timestamp when a telemetry was sent for a certain error to prevent
        //multiple telemetry call flooding in case the server is not being sending valid responses
        private static readonly ConcurrentDictionary<string, DateTime> telemetrySentForError = new ConcurrentDictionary<string, DateTime>(); 

        /// <summary>
        /// Conditional drops calls to this method at compile time unless the calling build defines
        /// RELEASE, so other builds never register the handler.
        /// </summary>
        [Conditional("RELEASE")]
        public static void ConfigureCertPinning()
        {
            ServicePointManager.ServerCertificateValidationCallback += ValidateServerCertificate;
        }

        [Conditional("RELEASE")]
        public static void UnconfigureCertPinning()
        {
            ServicePointManager.ServerCertificateValidationCallback -= ValidateServerCertificate;
        }

        private static bool ValidateServerCertificate(object request, X509Certificate certificate, X509Chain chain,
            SslPolicyErrors sslPolicyErrors)
        {
            // A null sender is rejected outright, and any sender that is not an HttpWebRequest
            // gets plain default-policy behaviour.
            if (request == null) return false;
            var httpWebRequest = request as HttpWebRequest;
            if (httpWebRequest == null) return sslPolicyErrors == SslPolicyErrors.None;

            var host = httpWebRequest.RequestUri.Host;
            if (!domainsToValidate.Contains(host.ToLower()))
                return sslPolicyErrors ==
                       SslPolicyErrors.None; // skip validation for urls we are not responsible for

            // Stays empty on success. Any non-empty text both marks a problem and serves as the
            // throttling key, so messages that embed a host, subject or policy value are throttled
            // separately for each value.
            var certPinningError = string.Empty;
            bool retVal;
            try
            {
                if (sslPolicyErrors == SslPolicyErrors.None)
                {
                    var cn = Security.GetCNFromSubject(certificate.Subject);
                    if (cn.Equals("rallatix.com", StringComparison.InvariantCultureIgnoreCase))
                        retVal = true;
                    else
                    {
                        certPinningError = $"Failed to validate certificate CN - subject {certificate.Subject} is unexpected";
                        retVal = true; // accept the connection to avoid breaking the app since it's only a warning
                    }
                }
                else
                {
                    certPinningError = $"Failed to validate certificate for {host} with error: {sslPolicyErrors}";
                    // Framework-reported chain or name errors are the only case here that refuses
                    // the connection.
                    retVal = false;
                }
            }
            catch (Exception ex)
            {
                var baseException = ex.GetBaseException();
                certPinningError = $"An error occurred while performing certificate validation: {baseException.Message} {Logger.GetExceptionTypeFullName(baseException)}";
                // An exception during the check accepts the connection, as a CN mismatch does, and
                // is only reported.
                retVal = true;    
            }
            
            if (!string.IsNullOrEmpty(certPinningError) && ShouldSendTelemetry(certPinningError))
                SendCertPinningErrorTelemetry(certPinningError);

            return retVal;
        }

        private static bool ShouldSendTelemetry(string error)
        {
            try
            {
                // Example: the first report at 09:00 adds the key and returns true. The same text
                // at 20:00 is 11 hours later and returns false. At 09:00 the next day the stored
                // time is reset and true is returned.
                if (telemetrySentForError.TryGetValue(error, out var lastSentTime))
                {
                    if (DateTime.UtcNow - lastSentTime >= TimeSpan.FromHours(24))
                    {
                        telemetrySentForError[error] = DateTime.UtcNow;
                        return true;
                    }

                    return false;
                }

                telemetrySentForError.TryAdd(error, DateTime.UtcNow);
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while checking if certificate pinning telemetry has been sent", ex);
                // A failure here suppresses the report rather than letting an exception escape
                // into the validation callback.
                return false;
            }
        }

        private static void SendCertPinningErrorTelemetry(string certPinningError)
        {
            try
            {
                Logger.Write(certPinningError, Logger.Severity.Warning);
                var settings = ServiceLocator.Settings;
                var uploader = new UploaderClient(NetUtil.GetProxy(settings.ProxyMethod, settings.ProxyUrl, settings.ProxyPort, settings.ProxyLogin, settings.ProxyPassword));
                var telemetry = new Telemetry(settings.LicenseKey, uploader, false);
                var publisherTelemetry = new TelemetryModels.PublisherUsage(settings.LicenseKey) {CertPinningError = certPinningError};
                UnconfigureCertPinning(); //avoiding infinite recursion because Send validates the cert, thus invokes this callback when executed within this callback
                telemetry.Send(publisherTelemetry);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while sending certificate pinning errors to the telemetry server", ex);
            }
            finally
            {
                // Runs even when building or sending the telemetry throws, so the handler is
                // restored after every attempt.
                ConfigureCertPinning();
            }
        }
    }
}
