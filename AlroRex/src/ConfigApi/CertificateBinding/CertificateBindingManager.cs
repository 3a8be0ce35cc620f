/*
 * Lists certificates from the LocalMachine personal store and reads, adds and removes http.sys SSL
 * bindings by running netsh. GetAvailableCertificates grades each certificate with
 * ValidateCertificate. BindCertificate uses that list to confirm the requested thumbprint exists
 * and passes, after GetCurrentBinding reports what the ip:port already holds. Reads run netsh http
 * show sslcert and match its text line by line, while writes run netsh add or delete through the
 * runas verb and judge only the exit code. Public methods log failures and return a partial list,
 * false, null or a failure result instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Security.AccessControl;
using System.Security.Cryptography.X509Certificates;
using velveren.Logger;
using velveren.Logger.Extensions;
namespace AlroRex.ConfigApi.CertificateBinding;

public class CertificateBindingManager
{
    // Unique GUID for the Config API application to avoid conflicts with third-party applications
    private const string VELVEREN_CONFIG_API_APP_ID = "{B8F5E3A2-7D4C-4E9B-8A1F-6C3D2E4B5A7C}";

    /// <summary>
    /// Null when no factory is given; every log call uses the null-conditional operator, so the
    /// manager also runs without logging.
    /// </summary>
    private readonly VelverenLogger? _logger;
    public CertificateBindingManager(Factories.ILoggerFactory? loggerFactory = null)
    {
        this._logger = loggerFactory?.CreateInstance("CertificateBindingManager");
    }
    /// <summary>
    /// Gets a list of available certificates in the Local Machine certificate store
    /// </summary>
    public List<CertificateInfo> GetAvailableCertificates()
    {
        // Declared outside the try so certificates read before a failure are still sorted and
        // returned.
        var certificates = new List<CertificateInfo>();

        try
        {
            // Only LocalMachine\My is enumerated, so BindCertificate can only bind a thumbprint
            // found in that store.
            using (var store = new X509Store(StoreName.My, StoreLocation.LocalMachine))
            {
                store.Open(OpenFlags.ReadOnly);
                foreach (X509Certificate2 cert in store.Certificates)
                {
                    // The X509Certificate2 object itself is kept so CertificateInfo's key-usage,
                    // chain and SAN queries can read it later.
                    var certInfo = new CertificateInfo
                    {
                        Thumbprint = cert.Thumbprint,
                        FriendlyName = cert.FriendlyName,
                        Subject = cert.Subject,
                        Issuer = cert.Issuer,
                        NotBefore = cert.NotBefore,
                        NotAfter = cert.NotAfter,
                        HasPrivateKey = cert.HasPrivateKey,
                        X509Certificate = cert
                    };

                    // Validate certificate for SSL binding use
                    var validation = ValidateCertificate(cert);
                    // The validation outcome drives the sort order below and is what
                    // BindCertificate checks before calling netsh.
                    certInfo.IsValid = validation.isValid;
                    certInfo.ValidationMessage = validation.error;

                    certificates.Add(certInfo);
                }
            }
        }
        catch (Exception ex)
        {
            // A failure opening or reading the store is only logged; the caller receives the
            // entries gathered so far, possibly none.
            this._logger?.LogException($"Failed to enumerate certificates from Local Machine store.", ex);
        }

        // Sort by validity and expiration date (valid certificates first, then by expiration date)
        return certificates
            .OrderByDescending(c => c.IsValid)
            .ThenBy(c => c.NotAfter)
            .ToList();
    }
    /// <summary>
    /// Validates a certificate for use with SSL port binding.
    /// </summary>
    private (bool isValid, string error) ValidateCertificate(X509Certificate2 cert)
    {
        // Checks run in a fixed order and the first failure decides the message, so an expired
        // certificate without a private key reports the missing key.
        if (!cert.HasPrivateKey)
            return (false, "Certificate does not have a private key");

        // Both bounds use local time, and X509Certificate2 exposes NotBefore and NotAfter in local
        // time, so the comparison is consistent.
        if (DateTime.Now > cert.NotAfter)
            return (false, "Certificate has expired");

        if (DateTime.Now < cert.NotBefore)
            return (false, "Certificate is not yet valid");

        // Check if it's suitable for server authentication (TLS)
        var hasServerAuth = cert.Extensions.OfType<X509EnhancedKeyUsageExtension>()
            .Any(ext => ext.EnhancedKeyUsages.Cast<System.Security.Cryptography.Oid>().Any(oid => oid.Value == "1.3.6.1.5.5.7.3.1")); // Server Authentication

        // Requires an Enhanced Key Usage extension that lists server authentication; a certificate
        // with no such extension at all fails here.
        if (!hasServerAuth)
            return (false, "Certificate is not valid for server authentication");

        // Require a DNS entry in the Subject Alternative Name (SAN) extension
        var hasSan = cert.Extensions.Cast<X509Extension>()
            .Where(ext => ext.Oid?.Value == "2.5.29.17") // Subject Alternative Name
            .Select(ext => ext.Format(false))
            .Any(text => text.IndexOf("DNS", StringComparison.OrdinalIgnoreCase) >= 0);

        // The SAN test only looks for the text DNS anywhere in the formatted extension, in any
        // case; no host name is compared.
        if (!hasSan)
            return (false, "Certificate has no DNS Subject Alternative Name (SAN). It must include the FQDN clients use to connect");

        return (true, "Valid for SSL binding");
    }

    /// <summary>
    /// Checks if a port has SSL certificate binding using netsh
    /// </summary>
    public bool IsCertificateBindingPresent(int port, string ipAddress = "0.0.0.0")
    {
        // Runs without the runas verb, and UseShellExecute must be false for output redirection to
        // work.
        try
        {
            var processInfo = new ProcessStartInfo
            {
                FileName = "netsh",
                Arguments = $"http show sslcert",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            };

            using (var process = Process.Start(processInfo))
            {
                // Reading all output before WaitForExit keeps the child from blocking on a full
                // output pipe.
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();

                // Check if our port is in the output
                string portLine = $"IP:port                      : {ipAddress}:{port}";
                return output.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                    .Any(l => l.Trim() == portLine);
            }
        }
        catch (Exception ex)
        {
            this._logger?.LogException($"Failed to check if certificate binding exists for port {port}.", ex);
            // Any failure reads as no binding, which UnbindCertificate treats as nothing to
            // remove.
            return false;
        }
    }

    /// <summary>
    /// Checks whether a port is actively in use (something is listening on it)
    /// </summary>
    public bool IsPortInUse(int port)
    {
        try
        {
            var props = IPGlobalProperties.GetIPGlobalProperties();
            var listeners = props.GetActiveTcpListeners();
            bool inUse = listeners.Any(ep => ep.Port == port);
            this._logger?.LogDebug($"Port {port} in-use check: {inUse}");
            return inUse;
        }
        catch (Exception ex)
        {
            this._logger?.LogException($"Failed to check whether port {port} is in use.", ex);
            // A failure reports the port as free.
            return false;
        }
    }

    /// <summary>
    /// Gets the certificate thumbprint currently bound to a port, if any
    /// </summary>
    public (bool exists, string? thumbprint) GetCurrentBinding(int port, string ipAddress = "0.0.0.0")
    {
        try
        {
            var processInfo = new ProcessStartInfo
            {
                FileName = "netsh",
                Arguments = $"http show sslcert",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            };

            using (var process = Process.Start(processInfo))
            {
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();

                // Parse the output to find our binding
                string portLine = $"IP:port                      : {ipAddress}:{port}";
                // This whole-text test runs first, so the line scan is skipped when the ip:port
                // string appears nowhere in the output.
                if (!output.Contains(portLine))
                {
                    return (false, null);
                }

                // Extract certificate hash from output
                var lines = output.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
                // Set when the binding's own IP:port line is seen; the first Certificate Hash line
                // after that point supplies the thumbprint.
                bool foundBinding = false;
                foreach (string line in lines)
                {
                    if (line.Trim() == portLine)
                    {
                        foundBinding = true;
                    }
                    else if (foundBinding && line.Contains("Certificate Hash"))
                    {
                        // Extract thumbprint from line like "Certificate Hash                : 1234567890ABCDEF"
                        var parts = line.Split(':');
                        // Example: 'Certificate Hash : ab12cd' splits on the colon into
                        // 'Certificate Hash ' and ' ab12cd', and the trimmed second part is
                        // returned.
                        if (parts.Length > 1)
                        {
                            return (true, parts[1].Trim());
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            this._logger?.LogException($"Failed to get current certificate binding for port {port}.", ex);
        }

        // Reached on failure, or when no hash line follows the port line.
        return (false, null);
    }

    /// <summary>
    /// Binds a certificate to a port using the http.sys API (netsh)
    /// </summary>
    public CertificateBindingOperationResult BindCertificate(string thumbprint, int port, string ipAddress = "0.0.0.0")
    {
        try
        {
            // Check if already bound
            var (exists, currentThumbprint) = GetCurrentBinding(port, ipAddress);
            // An existing binding with the same thumbprint, compared case-insensitively, stops
            // here; a different one is only noted now and is removed after the new certificate
            // passes its checks.
            if (exists)
            {
                if (currentThumbprint?.Equals(thumbprint, StringComparison.OrdinalIgnoreCase) == true)
                {
                    // AlreadyBound is built as a failure result, yet Success reports true for it,
                    // so callers see this outcome as success.
                    return CertificateBindingOperationResult.FailureResult(
                        CertificateBindingResult.AlreadyBound,
                        $"Certificate is already bound to {ipAddress}:{port}");
                }
                else
                {
                    // Different certificate is bound - unbind first
                    this._logger?.LogDebug($"Different certificate is bound to {ipAddress}:{port}. Unbinding first.");
                }
            }

            // Verify certificate exists in store
            var certificates = GetAvailableCertificates();
            // Re-reads the whole store on each call; a store read failure yields an empty list and
            // so reports CertificateNotFound.
            var cert = certificates.FirstOrDefault(c => c.Thumbprint.Equals(thumbprint, StringComparison.OrdinalIgnoreCase));

            if (cert == null)
            {
                return CertificateBindingOperationResult.FailureResult(
                    CertificateBindingResult.CertificateNotFound,
                    "Certificate not found in Local Machine certificate store");
            }

            // The stored ValidationMessage, such as the SAN or expiry reason, is passed back to
            // the caller.
            if (!cert.IsValid)
            {
                return CertificateBindingOperationResult.FailureResult(
                    CertificateBindingResult.InvalidCertificate,
                    $"Certificate is not valid: {cert.ValidationMessage}");
            }

            // Parsing happens before any unbind, so a malformed address leaves an existing binding
            // untouched; the parsed value is discarded and the original string goes to netsh.
            if (!IPAddress.TryParse(ipAddress, out _))
            {
                return CertificateBindingOperationResult.FailureResult(
                    CertificateBindingResult.BindingFailed,
                    "Invalid IP address for certificate binding");
            }

            // exists reflects the check at the top; unbinding waits until every validation has
            // passed, so a rejected request never removes the current binding.
            if (exists)
            {
                // http.sys refuses to add a second binding on the same ip:port, so the old one
                // is removed first. It stays removed if the add itself fails.
                var unbindResult = UnbindCertificate(port, ipAddress);
                if (!unbindResult.Success)
                {
                    // The unbind's own Result, such as UserCancelled or UnbindFailed, is returned
                    // unchanged and no add is attempted.
                    return unbindResult;
                }
            }

            // Bind using netsh
            string netshArgs = $"http add sslcert ipport={ipAddress}:{port} certhash={thumbprint} appid={VELVEREN_CONFIG_API_APP_ID}";

            // runas needs UseShellExecute true, which prompts for elevation but rules out output
            // redirection, so only the exit code can be checked.
            var processInfo = new ProcessStartInfo
            {
                FileName = "netsh",
                Arguments = netshArgs,
                Verb = "runas", // Run as administrator
                UseShellExecute = true,
                CreateNoWindow = false,
                WindowStyle = ProcessWindowStyle.Hidden
            };

            this._logger?.LogInformation($"Binding certificate {thumbprint} to {ipAddress}:{port}");

            using (var process = Process.Start(processInfo))
            {
                process.WaitForExit();

                // Exit code zero is the only success signal; any other code becomes BindingFailed
                // with the code in the message.
                if (process.ExitCode == 0)
                {
                    this._logger?.LogInformation($"Certificate bound successfully");
                    return CertificateBindingOperationResult.SuccessResult("Certificate bound successfully");
                }
                else
                {
                    string error = $"netsh command failed with exit code {process.ExitCode}";
                    this._logger?.LogError(error);
                    return CertificateBindingOperationResult.FailureResult(
                           CertificateBindingResult.BindingFailed,
                           error);
                }
            }
        }
        catch (Win32Exception win32Ex) when (win32Ex.NativeErrorCode == 1223)
        {
            // User cancelled UAC prompt
            this._logger?.LogWarning($"User cancelled certificate binding operation");
            return CertificateBindingOperationResult.FailureResult(
                CertificateBindingResult.UserCancelled,
                "User cancelled the elevation prompt");
        }
        catch (Win32Exception win32Ex)
        {
            // Any Win32Exception other than a cancelled prompt is reported as
            // InsufficientPermissions, with the exception text in ErrorDetails.
            this._logger?.LogException($"Failed to bind certificate due to Win32 error", win32Ex);
            return CertificateBindingOperationResult.FailureResult(
                      CertificateBindingResult.InsufficientPermissions,
                      $"Failed to bind certificate. Administrator privileges may be required.",
                      win32Ex.Message);
        }
        catch (Exception ex)
        {
            this._logger?.LogException($"Failed to bind certificate", ex);
            // Any other exception is reported as BindingFailed, with its message in ErrorDetails.
            return CertificateBindingOperationResult.FailureResult(
                      CertificateBindingResult.BindingFailed,
                      $"An unexpected error occurred while binding the certificate",
                      ex.Message);
        }
    }

    /// <summary>
    /// Unbinds a certificate from a port using the http.sys API (netsh)
    /// </summary>
    public CertificateBindingOperationResult UnbindCertificate(int port, string ipAddress = "0.0.0.0")
    {
        try
        {
            // Check if binding exists
            if (!this.IsCertificateBindingPresent(port, ipAddress))
            {
                // A missing binding counts as success, which lets BindCertificate go on to the
                // add; a failed netsh listing also lands here because IsCertificateBindingPresent
                // returns false on error.
                return CertificateBindingOperationResult.SuccessResult(
                    "No certificate binding exists");
            }
            // Unbind using netsh
            string netshArgs = $"http delete sslcert ipport={ipAddress}:{port}";

            // Deletion uses the same elevated, hidden-window launch as binding, so only the exit
            // code is available.
            var processInfo = new ProcessStartInfo
            {
                FileName = "netsh",
                Arguments = netshArgs,
                Verb = "runas", // Run as administrator
                UseShellExecute = true,
                CreateNoWindow = false,
                WindowStyle = ProcessWindowStyle.Hidden
            };

            this._logger?.LogInformation($"Unbinding certificate from {ipAddress}:{port}");

            using (var process = Process.Start(processInfo))
            {
                process.WaitForExit();

                if (process.ExitCode == 0)
                {
                    this._logger?.LogInformation($"Certificate unbound successfully");
                    return CertificateBindingOperationResult.SuccessResult("Certificate unbound successfully");
                }
                else
                {
                    string error = $"netsh delete command failed with exit code {process.ExitCode}";
                    this._logger?.LogError(error);
                    return CertificateBindingOperationResult.FailureResult(
                           CertificateBindingResult.UnbindFailed,
                           error);
                }
            }
        }
        catch (Win32Exception win32Ex) when (win32Ex.NativeErrorCode == 1223)
        {
            // User cancelled UAC prompt
            this._logger?.LogWarning($"User cancelled certificate unbinding operation");
            return CertificateBindingOperationResult.FailureResult(
                CertificateBindingResult.UserCancelled,
                "User cancelled the elevation prompt");
        }
        catch (Exception ex)
        {
            this._logger?.LogException($"Failed to unbind certificate", ex);
            // Unlike BindCertificate, a Win32Exception that is not a cancellation is not singled
            // out here and maps to UnbindFailed.
            return CertificateBindingOperationResult.FailureResult(
                     CertificateBindingResult.UnbindFailed,
                     $"An unexpected error occurred while unbinding the certificate",
                     ex.Message);
        }
    }
}
