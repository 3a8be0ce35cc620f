using CERTENROLLLib;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Crypto;
using AlroRex.Exceptions;
using CylaTra;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Management;
using System.Management.Automation;
using System.Runtime.InteropServices;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using Microsoft.UpdateServices.Administration;
using Microsoft.Win32;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using System.Security.Cryptography;
using X509Extension = System.Security.Cryptography.X509Certificates.X509Extension;
using X509KeyUsageExtension = System.Security.Cryptography.X509Certificates.X509KeyUsageExtension;

namespace AlroRex.Certificate
{
    public class CertManager
    {
        /// <summary>
        /// Shared by every method. It stays null until ConfigureLogger is called, which is why each
        /// call uses the null-conditional operator; before configuration, logging silently does
        /// nothing.
        /// </summary>
        private static VelverenLogger _log;

        /// <summary>
        /// Compared with certificate.PublicKey.Oid.Value in the switch statements of
        /// CheckCertificateValidity and GetCertPublicKey. Only these three algorithms get a
        /// key-size check or a size report.
        /// </summary>
        public const string RSA = "1.2.840.113549.1.1.1";
        public const string DSA = "1.2.840.10040.4.1";
        public const string ECC = "1.2.840.10045.2.1";

        /// <summary>
        /// When set, SignOnce in SignTextFile passes its arguments here and returns without calling
        /// FileSigner. The arguments are, in order: file path, timestamp URL for this attempt,
        /// certificate, thumbprint, store name, enforceTimestamping and useLegacyMethod. The
        /// timestamp-retry and error-translation logic around it still runs.
        /// </summary>
        internal static Action<string, string, X509Certificate2, string, string, bool, bool> SignAttemptOverrideForTesting;

        /// <summary>
        /// Each failure is its own bit, so CheckCertificateValidity can OR several together. For
        /// example, an expired certificate without the code-signing EKU yields Expired |
        /// Not_For_Code_Signing = 0b00011000 (24). The catch path replaces the accumulated value
        /// with Unknown rather than adding to it.
        /// </summary>
        [Flags]
        public enum CertVerificationFailedReasons
        {
            None = 0,
            No_Private_Key = 0b00000001,
            Weak_Private_Key = 0b00000010,
            Not_Yet_Valid = 0b00000100,
            Expired = 0b00001000,
            Not_For_Code_Signing = 0b00010000,
            Near_Expiration = 0b00100000,
            Missing = 0b01000000,
            Unknown = 0b10000000,
        }

        /// <summary>
        /// Describes where a certificate's RSA private key lives. The defaults ("unknown", -1,
        /// false) remain whenever the key cannot be inspected. A ProviderType of -1 means no CSP
        /// type was read, and both the log line in SignTextFile and BuildLegacyProviderSigningError
        /// then leave the type out.
        /// </summary>
        internal sealed class PrivateKeyProviderInfo
        {
            public string ProviderName { get; set; } = "unknown";
            public int ProviderType { get; set; } = -1;
            public bool IsCng { get; set; }
            public bool HasPrivateKey { get; set; }
            /// <summary>
            /// Recomputed on each read. With the default IsCng false and ProviderType -1 it is
            /// false, so a key whose provider could not be determined is treated as unable to
            /// produce SHA-256 signatures.
            /// </summary>
            public bool SupportsSha256 => ProviderSupportsSha256(IsCng, ProviderType);
        }

        // Backdate created certs' NotBefore to absorb target clock skew.
        private const int NotBeforeBackdateMinutes = 5;

        /// <summary>
        /// Can be called again to replace the logger. A null factory sets _log to null and turns
        /// logging off.
        /// </summary>
        public static void ConfigureLogger(ILoggerFactory loggerFactory)
        {
            _log = loggerFactory?.CreateInstance(nameof(CertManager));
        }

/// <summary>
/// Export a certificate as .cer (public key only) from the LOCAL MACHINE store
/// </summary>
/// <param name="thumbprint">Certificate thumbprint to find</param>
/// <param name="storeName">Store name (e.g., "My", "CA", "Root")</param>
/// <returns>Certificate export result with .cer data</returns>
public static CertificateExportResultDto ExportCertificate(string thumbprint, string storeName)
{
    // The method does not throw to its caller: every path, including both catch blocks, returns
    // this DTO with Success set and either ErrorMessage or the certificate data.
    var exportResult = new CertificateExportResultDto();

    try
    {
        if (string.IsNullOrWhiteSpace(thumbprint))
        {
            exportResult.Success = false;
            exportResult.ErrorMessage = "Certificate thumbprint is required";
            return exportResult;
        }

        // Default to "My" store if not specified
        var actualStoreName = string.IsNullOrWhiteSpace(storeName) ? "My" : storeName;

        // A read-only open is enough, because the certificate is only exported and never changed.
        using (var store = new X509Store(actualStoreName, StoreLocation.LocalMachine))
        {
            store.Open(OpenFlags.ReadOnly);

            // validOnly is false, so expired or untrusted certificates can still be exported.
            // FirstOrDefault yields null when nothing matches, which the next check turns into a
            // warning result.
            var certificate = store.Certificates
                .Find(X509FindType.FindByThumbprint, thumbprint, validOnly: false)
                .OfType<System.Security.Cryptography.X509Certificates.X509Certificate2>()
                .FirstOrDefault();

            if (certificate == null)
            {
                exportResult.Success = false;
                exportResult.ErrorMessage = $"Certificate with thumbprint {thumbprint} not found in {actualStoreName} store";
                _log?.LogWarning(exportResult.ErrorMessage);
                return exportResult;
            }

            _log?.LogInformation($"Exporting certificate as CER (public key only)");

            // Export as CER format (public key only) - no password needed
            var certBytes = certificate.Export(X509ContentType.Cert); // X509ContentType.Cert = .cer format

            // Sanitize file name and add .cer extension
            var fileName = SanitizeFileName(certificate.Subject) + ".cer";
            // Returned with the data so the receiver can label the file.
            var contentType = "application/x-x509-ca-cert"; // MIME type for .cer files

            // Return the certificate data as Base64
            exportResult.Success = true;
            // The DER bytes are Base64-encoded so they can travel as text inside the DTO.
            exportResult.CertificateData = Convert.ToBase64String(certBytes);
            // The name comes from the subject through SanitizeFileName. For example, "CN=Build
            // Signer" keeps its '=' (not an invalid file-name character), then loses the "CN="
            // prefix, giving "Build Signer.cer".
            exportResult.FileName = fileName;
            exportResult.ContentType = contentType;

            _log?.LogInformation($"Successfully exported certificate: {fileName} ({certBytes.Length} bytes)");

            return exportResult;
        }
    }
    catch (System.Security.Cryptography.CryptographicException ex)
    {
        // This handler comes before the general one so cryptographic failures get a more specific
        // message prefix.
        exportResult.Success = false;
        exportResult.ErrorMessage = $"Failed to export certificate: {ex.Message}";
        _log?.LogException("Cryptographic error during certificate export", ex);
        return exportResult;
    }
    catch (Exception ex)
    {
        exportResult.Success = false;
        exportResult.ErrorMessage = $"An unexpected error occurred: {ex.Message}";
        _log?.LogException("Error during certificate export", ex);
        return exportResult;
    }
}

        /// <summary>
        /// Exports the WSUS signing certificate to a temporary file and loads it from there.
        /// Returns null when WSUS has none configured, either because the export produced no file
        /// or because the thrown exception matches IsNoSigningCertificateConfigured. Any other
        /// failure is logged and rethrown.
        /// </summary>
        public static System.Security.Cryptography.X509Certificates.X509Certificate2 GetCodeSigningCertificateFromWsus()
        {
            using (var tempCertificate = new DisposableFile())
            {
                try
                {
                    if (SaveCodeSigningCertificate(tempCertificate.FullName))
                    {
                        // The file is read here, while it is still inside the using block that
                        // owns it.
                        var cert = new X509Certificate2(tempCertificate.FullName);
                        _log?.LogDebug($"Successfully extracted the certificate from WSUS");
                        return cert;
                    }
                    else
                    {
                        _log?.LogDebug("No WSUS code signing certificate is configured on this server. This is expected on a downstream WSUS server.");
                        return null;
                    }
                }
                catch (Exception exc) when (IsNoSigningCertificateConfigured(exc))
                {
                    _log?.LogDebug("No WSUS code signing certificate is configured on this server. This is expected on a downstream WSUS server.");
                    return null;
                }
                catch (Exception exc)
                {
                    var error = "An error occurred while extracting the certificate from WSUS: ";
                    // A message that starts with the literal "%1" gets a pointer to a help article
                    // appended.
                    if (exc.Message.StartsWith("%1"))
                    {
                        error += " See Kb: https://docs.vendor.example/ui-doc-wsus-invalid-win32-application";
                    }
                    _log?.LogError(error + " " + tempCertificate.FullName + " : " + exc.Message);
                    // The bare throw keeps the original exception and its stack trace for the
                    // caller.
                    throw;
                }
            }
        }

        // True when the failure indicates the server simply has no code signing
        // certificate configured. A downstream WSUS server inherits its publisher
        // cert from an upstream server via the database, so it legitimately has no
        // cert in the configuration database; this is by design, not an error.
        private static bool IsNoSigningCertificateConfigured(Exception ex)
        {
            // Walks the whole InnerException chain, so a file-not-found wrapped by the WSUS API
            // still counts. Any one of three tests is enough: the exception type, a specific
            // HResult value, or a case-insensitive match on the message text. The text test
            // catches exceptions whose type and HResult say nothing about the missing file.
            for (var current = ex; current != null; current = current.InnerException)
            {
                if (current is FileNotFoundException)
                    return true;

                if (current.HResult == -2147024894)
                    return true;

                if (!string.IsNullOrEmpty(current.Message) && current.Message.IndexOf("The system cannot find the file specified", StringComparison.OrdinalIgnoreCase) >= 0)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// The empty name selects the default LocalMachine store; the "WSUS" store is searched
        /// second. Each entry keeps the store name it came from (empty for the default store). A
        /// certificate present in both stores appears twice.
        /// </summary>
        public static List<InstalledCertificate> GetCodeSigningCertificatesFromWindowsStores()
        {
            var codeSigningCerts = new List<InstalledCertificate>();

            _log?.LogInformation($"Searching for code signing certificates in Windows store.");
            codeSigningCerts.AddRange(GetCodeSigningCertificatesFromWindowsStore(string.Empty));

            _log?.LogInformation($"Searching for code signing certificates in WSUS store.");
            codeSigningCerts.AddRange(GetCodeSigningCertificatesFromWindowsStore("WSUS"));

            return codeSigningCerts;
        }

        // Returns the most recently-issued code signing certificate across the
        // Windows stores, or null if none are available. "Latest" is determined by
        // NotBefore (when the cert became valid), so a superseded certificate does
        // not shadow a newly added one.
        public static InstalledCertificate GetLatestCodeSigningCertificateFromWindowsStores()
        {
            // OrderByDescending is a stable sort, so certificates with equal NotBefore keep list
            // order, with default-store entries ahead of WSUS-store entries. An empty list yields
            // null.
            var match = GetCodeSigningCertificatesFromWindowsStores()
                .OrderByDescending(c => c.Certificate.NotBefore)
                .FirstOrDefault();

            if (match == null)
            {
                _log?.LogInformation("No code signing certificate was found in the Windows stores.");
            }
            else
            {
                _log?.LogDebug($"Latest code signing certificate: {match.Certificate.FriendlyName} [{match.Certificate.Thumbprint}] (NotBefore {match.Certificate.NotBefore:o})");
            }

            return match;
        }

        /// <summary>
        /// Lists every certificate in the default LocalMachine store that has a private key and is
        /// currently inside its validity window. There is no EKU check here, unlike
        /// GetCodeSigningCertificatesFromWindowsStore.
        /// </summary>
        public static List<InstalledCertificate> GetCertificatesFromWindowsStores()
        {
            var certs = new List<InstalledCertificate>();

            X509Store store = null;

            try
            {
                store = new X509Store(StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadOnly);

                foreach (X509Certificate2 certificate in store.Certificates)
                {
                    // Both comparisons are strict. A certificate whose NotBefore or NotAfter
                    // equals the current instant exactly is pruned.
                    if (certificate.HasPrivateKey &&
                        DateTime.Compare(DateTime.Now, certificate.NotAfter) < 0 &&
                        DateTime.Compare(DateTime.Now, certificate.NotBefore) > 0
                    )
                    {
                        certs.Add(new InstalledCertificate(string.Empty, certificate));
                    }
                    else
                    {
                        _log?.LogDebug("Pruning " + certificate.FriendlyName + " [" + certificate.Thumbprint +
                            "] because it is not a valid certificate");
                    }
                }
            }
            catch (Exception exception)
            {
                // An exception stops the enumeration, but certificates already collected are still
                // returned, so callers may get a partial list instead of an error.
                _log?.LogException("while searching for certificates", exception);
            }
            finally
            {
                // Errors from Close are swallowed so the finally block cannot replace the method's
                // result with an exception.
                if (store != null)
                {
                    try
                    {
                        store.Close();
                    }
                    catch
                    {

                    }
                }
            }

            return certs;
        }

        /// <summary>
        /// A null, empty or whitespace name opens the default LocalMachine store. The name is
        /// stored as given in each InstalledCertificate, so callers can tell which store a result
        /// came from.
        /// </summary>
        private static List<InstalledCertificate> GetCodeSigningCertificatesFromWindowsStore(string storeName)
        {
            var certs = new List<InstalledCertificate>();

            X509Store store = null;

            try
            {
                if (!string.IsNullOrWhiteSpace(storeName))
                {
                    store = new X509Store(storeName, StoreLocation.LocalMachine);
                }
                else
                {
                    store = new X509Store(StoreLocation.LocalMachine);
                }

                store.Open(OpenFlags.ReadOnly);

                foreach (X509Certificate2 certificate in store.Certificates)
                {
                    // All four conditions must hold: private key, code-signing EKU, not yet at
                    // NotAfter and strictly after NotBefore. Anything else is pruned, with a debug
                    // log line.
                    if (certificate.HasPrivateKey &&
                        IsCodeSigning(certificate) &&
                        DateTime.Compare(DateTime.Now, certificate.NotAfter) < 0 &&
                        DateTime.Compare(DateTime.Now, certificate.NotBefore) > 0
                    )
                    {
                        certs.Add(new InstalledCertificate(storeName, certificate));
                    }
                    else
                    {
                        _log?.LogDebug("Pruning " + certificate.FriendlyName + " [" + certificate.Thumbprint +
                            "] because it is not a valid code signing certificate");
                    }
                }
            }
            catch (Exception exception)
            {
                _log?.LogException("while searching for code signing certificates", exception);
            }
            finally
            {
                if (store != null)
                {
                    try
                    {
                        store.Close();
                    }
                    catch
                    {

                    }
                }
            }

            return certs;
        }

        /// <summary>
        /// Does a linear scan comparing thumbprints case-insensitively. Returns null when nothing
        /// matches, when the store cannot be opened, or when the thumbprint is null, because
        /// string.Compare against null is non-zero. A thumbprint containing spaces never matches.
        /// </summary>
        public static System.Security.Cryptography.X509Certificates.X509Certificate2 GetCertificate(string thumbprint, string storeName)
        {
            try
            {
                using (var store = new X509Store(storeName, StoreLocation.LocalMachine))
                {
                    store.Open(OpenFlags.ReadOnly);

                    foreach (X509Certificate2 cert in store.Certificates)
                    {
                        // For example, "ab12…" matches a stored "AB12…".
                        if (string.Compare(thumbprint, cert.Thumbprint, StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            store.Close();
                            return cert;
                        }
                    }
                }

                _log?.LogWarning($"Cannot retrieve certificate with thumbprint [{thumbprint}] in store [{storeName}]");
            }
            catch (Exception exc)
            {
                _log?.LogError($"Cannot retrieve certificate with thumbprint [{thumbprint}] in store [{storeName}]: {exc.Message}");
            }

            return null;
        }

        /// <summary>
        /// Asks the WSUS configuration to write its signing certificate to the given path. Success
        /// is judged only by whether the file exists afterwards. Exceptions from the WSUS API
        /// propagate, which is what lets GetCodeSigningCertificateFromWsus classify them.
        /// </summary>
        public static bool SaveCodeSigningCertificate(string filename)
        {
            var server = AdminProxy.GetUpdateServer();
            var config = server.GetConfiguration();

            _log?.LogDebug("Export WSUS Certificate to " + filename);
            config.GetSigningCertificate(filename);

            var fileInfo = new FileInfo(filename);

            return fileInfo.Exists;
        }

        /// <summary>
        /// The order matters. The PFX and password are set, then Save persists the change, then the
        /// certificate is exported back out of WSUS, so the trust stores receive the certificate
        /// WSUS now holds rather than the input file. If that export leaves no file, the trust
        /// stores are skipped without an error.
        /// </summary>
        public static void ImportCertificateIntoWsus(string pfxFilename, string password)
        {
            _log?.LogDebug("Importing the certificate into WSUS:  " + pfxFilename);

            var server = AdminProxy.GetUpdateServer();
            var config = server.GetConfiguration();

            config.SetSigningCertificate(pfxFilename, password);
            config.Save();

            _log?.LogInformation($"Successfully imported the certificate into WSUS");

            using (var tempFolder = new DisposableFolder())
            {
                // Installation works from this exported public certificate file, not from the PFX.
                var derFilename = Path.Combine(tempFolder.FullName, "temp.cer");

                if (SaveCodeSigningCertificate(derFilename))
                {
                    // IsSelfSigned compares names only, and it returns false if the file cannot be
                    // read; in that case only TrustedPublisher gets the certificate.
                    if (IsSelfSigned(derFilename))
                    {
                        InstallCertificate(derFilename, StoreName.Root);
                        _log?.LogInformation($"Successfully added the certificate to the Trusted Root certificate store");
                    }
                    
                    InstallCertificate(derFilename, StoreName.TrustedPublisher);
                    _log?.LogInformation($"Successfully added the certificate into the Trusted Publishers certificate store");
                }
            }
        }

        /// <summary>
        /// Mirrors ImportCertificateIntoWsus, but uses the parameterless SetSigningCertificate
        /// overload. It first runs two preparation steps. Both only log their own failures, so they
        /// never stop the import.
        /// </summary>
        public static void SetSigningCertificateDefault()
        {
            _log?.LogDebug("Importing the certificate into WSUS:  Default WSUS Code Signing Certificate");

            // Runs before SetSigningCertificate, so the service start mode and the registry flag
            // are adjusted before WSUS is asked for a certificate.
            TestWsusCertService();
            TestAllowSelfSigned();

            var server = AdminProxy.GetUpdateServer();
            var config = server.GetConfiguration();

            config.SetSigningCertificate();
            config.Save();

            _log?.LogInformation($"Successfully imported the certificate into WSUS");

            using (var tempFolder = new DisposableFolder())
            {
                var derFilename = Path.Combine(tempFolder.FullName, "temp.cer");

                if (SaveCodeSigningCertificate(derFilename))
                {
                    if (IsSelfSigned(derFilename))
                    {
                        InstallCertificate(derFilename, StoreName.Root);
                        _log?.LogInformation($"Successfully added the certificate to the Trusted Root certificate store");
                    }

                    InstallCertificate(derFilename, StoreName.TrustedPublisher);
                    _log?.LogInformation($"Successfully added the certificate into the Trusted Publishers certificate store");
                }
            }
        }

        /// <summary>
        /// MachineKeySet | PersistKeySet imports the key into the machine key store and keeps it
        /// there after the certificate object is disposed. A wrong password or an unreadable file
        /// returns Unknown alone, not a combination of flags.
        /// </summary>
        public static CertVerificationFailedReasons CheckCertificateValidity(string pfxfilename, string password)
        {
            try
            {
                using (var certificate = new X509Certificate2(pfxfilename, password, X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet))
                {
                    return CheckCertificateValidity(certificate);
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while verifying certificate requirements:" + ex.Message);
            }

            return CertVerificationFailedReasons.Unknown;
        }

        /// <summary>
        /// Accumulates failure flags. An exception outside the private-key block replaces
        /// everything gathered so far with Unknown.
        /// </summary>
        public static CertVerificationFailedReasons CheckCertificateValidity(System.Security.Cryptography.X509Certificates.X509Certificate2 certificate)
        {
            var reasons = CertVerificationFailedReasons.None;

            try
            {
                // One captured time is used for all date checks, so they cannot disagree across a
                // clock tick.
                var now = DateTime.Now;

                if (!certificate.HasPrivateKey)
                {
                    reasons |= CertVerificationFailedReasons.No_Private_Key;
                }
                else
                {
                    // Private Key tests
                    try
                    {
                        // Starts as true, so algorithms outside the three cases, or a null key
                        // object, are never flagged as weak.
                        var isValid = true;

                        // Check that the private key of the certificate has a sufficient safe length
                        switch (certificate.PublicKey.Oid.Value)
                        {
                            case RSA:
                                var rsa = certificate.GetRSAPrivateKey();
                                if (rsa != null)
                                {
                                    _log?.LogDebug("Private key algorithm: " + rsa.SignatureAlgorithm);
                                    // For example, a 1024-bit RSA key sets Weak_Private_Key, while
                                    // 2048 or 4096 passes.
                                    isValid = rsa.KeySize >= 2048;
                                }
                                break;
                            case DSA:
                                var dsa = certificate.GetDSAPrivateKey();
                                if (dsa != null)
                                {
                                    _log?.LogDebug("Private key algorithm: " + dsa.SignatureAlgorithm);
                                    isValid = dsa.KeySize >= 2048;
                                }
                                break;
                            case ECC:
                                var ecc = certificate.GetECDsaPrivateKey();
                                if (ecc != null)
                                {
                                    _log?.LogDebug("Private key algorithm: " + ecc.SignatureAlgorithm);
                                    // ECDSA has a lower bar: a 256-bit or 384-bit curve passes.
                                    isValid = ecc.KeySize >= 256;
                                }
                                break;
                        }

                        if (!isValid)
                        {
                            reasons |= CertVerificationFailedReasons.Weak_Private_Key;
                        }

                    }
                    catch (Exception)
                    {
                        // When the key cannot be read, Weak_Private_Key is left unset and the date
                        // and EKU checks still run.
                        _log?.LogInformation($"The private key length cannot be tested. Assuming it is at least 1024 bits");
                    }
                }

                // Check validity date
                if (DateTime.Compare(now, certificate.NotBefore) < 0)
                {
                    reasons |= CertVerificationFailedReasons.Not_Yet_Valid;
                }

                // Reaching NotAfter counts as expired. Otherwise, 30 days or less remaining sets
                // Near_Expiration: 20 days left sets it, 31 does not. Expired and Near_Expiration
                // never both appear, but Not_Yet_Valid can combine with Near_Expiration.
                if (DateTime.Compare(now, certificate.NotAfter) >= 0)
                {
                    reasons |= CertVerificationFailedReasons.Expired;
                }
                else if (certificate.NotAfter.Subtract(now).TotalDays <= 30) // 1 month = 30 days
                {
                    reasons |= CertVerificationFailedReasons.Near_Expiration;
                }

                // Check Code Signing EKU 
                if (!IsCodeSigning(certificate))
                {
                    // Uses the same EKU test as the store searches, so a certificate rejected here
                    // would also be pruned from those results.
                    reasons |= CertVerificationFailedReasons.Not_For_Code_Signing;
                }
            }
            catch (Exception ex)
            {
                reasons = CertVerificationFailedReasons.Unknown;
                _log?.LogError($"An error occurred while verifying certificate requirements:" + ex.Message);
            }

            return reasons;
        }

        /// <summary>
        /// Returns text such as "RSA (2048 Bits)". For algorithms outside the three cases it
        /// returns "Unsupported algorithm". It returns an empty string when the key object is null,
        /// the size is zero, or an exception occurs.
        /// </summary>
        public static string GetCertPublicKey(System.Security.Cryptography.X509Certificates.X509Certificate2 certificate)
        {
            try
            {
                var publicKey = string.Empty;
                var size = 0;
                var algorithm = string.Empty;

                switch (certificate.PublicKey.Oid.Value)
                {
                    case RSA:
                        using (var rsa = certificate.GetRSAPublicKey()) 
                        { 
                            if (rsa != null)
                            {
                                size = rsa.KeySize;
                                algorithm = "RSA";  
                            }
                            // This break leaves both the using block, which disposes the key
                            // object, and the switch.
                            break;
                        }
                        
                    case DSA:
                        using (var dsa = certificate.GetDSAPublicKey()) 
                        {
                            if (dsa != null)
                            {
                                size = dsa.KeySize;
                                algorithm = "DSA";
                            }
                            break;
                        }
                        
                    case ECC:
                        using (var ecc = certificate.GetECDsaPublicKey()) 
                        {
                            if (ecc != null)
                            {
                                size = ecc.KeySize;
                                algorithm = "ECC";
                            }
                            break;
                        }
                    default:
                        _log?.LogWarning("Unsupported public key algorithm: " + certificate.PublicKey.Oid.FriendlyName);
                        return "Unsupported algorithm";
                }
                
                if (!string.IsNullOrEmpty(algorithm) && size > 0)
                {
                    publicKey = $"{algorithm} ({size} Bits)";
                    _log?.LogDebug("Public key algorithm: " + publicKey);
                    return publicKey;
                }
            }
            catch (Exception exc)
            {
                _log?.LogError($"An error occurred while getting the public key: " + exc.Message);
            }

            return string.Empty;
        }

        /// <summary>
        /// Builds a certificate, writes it as a password-protected PFX inside a temporary folder,
        /// and imports that file into WSUS. The password exists only in memory for this call.
        /// </summary>
        public static void UseSelfSignedCertificate(
            string subject,
            string friendlyName,
            int lifetime,
            int keyLength)
        {
            // Create a new self-signed certificate
            _log?.LogInformation($"Creating a self-signed certificate...");
            var cert = CreateSelfSignedCertificate(subject, friendlyName, lifetime, keyLength);

            // Make the certificate file a temporary file
            using (var tempFolder = new DisposableFolder())
            {
                var filename = Path.Combine(tempFolder.FullName, "temp.pfx");
                // A fresh GUID string for each call. The same value is passed to
                // ImportCertificateIntoWsus to open the file.
                var password = Guid.NewGuid().ToString();
                var bytes = cert.Export(X509ContentType.Pfx, password);

                // FileMode.Create overwrites any earlier file of the same name in the folder.
                using (var stream = new FileStream(filename, FileMode.Create))
                {
                    stream.Write(bytes, 0, bytes.Length);
                }

                ImportCertificateIntoWsus(filename, password);
            }
        }

        /// <summary>
        /// Create a self-signed certificate for code signing using certenroll
        /// </summary>
        /// <param name="subjectName"></param>
        /// <param name="friendlyName"></param>
        /// <param name="lifetime">Lifetime of certificate in years</param>
        /// <param name="keyLength">Size (in bits) of the private key for the certificate</param>
        /// <returns>Returns an X509 certificate object for the new certificate</returns>
        public static X509Certificate2 CreateSelfSignedCertificate(
            string subjectName,
            string friendlyName,
            int lifetime,
            int keyLength
        )
        {
            _log?.LogDebug($"Creating SelfSigned Cert");

            var enroll = new CX509Enrollment();
            // Combines the subject "CN=" name, the code-signing EKU, the SHA512 hash setting, the
            // lifetime in years and the key length into one encoded request.
            enroll.InitializeFromRequest(GetCertificateRequest(GetDistinguishedName(subjectName), GetEnhancedKeyUsage(), GetHashAlgorithm(), lifetime, keyLength));
            enroll.CertificateFriendlyName = friendlyName;

            // The output of CreateRequest is passed straight back to InstallResponse.
            // AllowUntrustedCertificate lets it be accepted even though no trusted issuer signed
            // it.
            var csr = enroll.CreateRequest(EncodingType.XCN_CRYPT_STRING_BASE64);
            enroll.InstallResponse(InstallResponseRestrictionFlags.AllowUntrustedCertificate, csr, EncodingType.XCN_CRYPT_STRING_BASE64, "");
            // The PFX uses an empty password, and the constructor below opens it with that same
            // empty string. Loading with Exportable is what allows UseSelfSignedCertificate to
            // call Export(Pfx) on the result afterwards.
            var base64encoded = enroll.CreatePFX("", PFXExportOptions.PFXExportChainWithRoot, EncodingType.XCN_CRYPT_STRING_BASE64);

            // instantiate the target class with the PKCS#12 data
            return new X509Certificate2(System.Convert.FromBase64String(base64encoded), "",
                // mark the private key as exportable (this is usually what you want to do)
                X509KeyStorageFlags.Exportable);
        }

        /// <summary>
        /// Generate a CCX500DistinguishedName representing the certificate subject name
        /// </summary>
        /// <param name="subjectName"></param>
        /// <returns></returns>
        private static CX500DistinguishedName GetDistinguishedName(string subjectName)
        {
            _log?.LogDebug($"Get DistinguishedName");

            // Only the "CN=" prefix is added; for example, "Build Signer" becomes "CN=Build
            // Signer".
            var dn = new CX500DistinguishedName();
            dn.Encode("CN=" + subjectName, X500NameFlags.XCN_CERT_NAME_STR_NONE);

            return dn;
        }

        /// <summary>
        /// A missing certificate throws before any attempt is made. Provider details are logged,
        /// and a provider without SHA-256 support triggers a warning but signing is still tried. A
        /// failed timestamped attempt is retried without timestamping only when a URL was given and
        /// timestamping is not enforced. On a non-SHA-256 provider, any final failure becomes the
        /// provider guidance exception; otherwise the original exception propagates.
        /// </summary>
        public static void SignTextFile(string filePath, string timestampServerUrl, string thumbprint,
            string storeName, bool enforceTimestamping)
        {
            // Signing PowerShell scripts with the native method throws exceptions like 
            // "Exception occurred while crypting: Object identifier (OID) is unknown."
            // or "ASN1 bad tag value met".
            // Using Powershell and Set-AuthenticodeSignature allows to sign successfully.

            _log?.LogInformation("Signing " + filePath + " with the code signing certificate [Thumbprint=" + thumbprint +
                "][Store=LocalMachine\\" + storeName + "]");

            // Set preferred siging method from registry
            var useLegacyMethod = GetRegistryValueAsInteger(@"SOFTWARE\RallaTix Publishing Service", "UseLegacyMethodToSignScript", 0) != 0;

            // GetCertificate returns null both when nothing matches and when the store cannot be
            // read; the check below handles both the same way.
            var certificate = GetCertificate(thumbprint, storeName);

            // Attempts the signature with the given timestamp server (may be empty).
            // Wrapped as a local function so the signing attempt — and therefore the
            // timestamp server used — can be retried without re-entering the method.
            void SignOnce(string tsUrlForAttempt)
            {
                // The hook replaces all the FileSigner calls, but the retry and error translation
                // in the outer method still apply to what it throws.
                if (SignAttemptOverrideForTesting != null)
                {
                    SignAttemptOverrideForTesting(filePath, tsUrlForAttempt, certificate, thumbprint, storeName, enforceTimestamping, useLegacyMethod);
                    return;
                }

                // A non-zero registry value goes straight to PowerShell. Otherwise the native
                // method is tried first, with PowerShell as a fallback. One SignOnce call can
                // therefore make two signing attempts, and with the timestamp retry the method can
                // make up to four.
                if (useLegacyMethod)
                {
                    _log?.LogInformation("Native method is disable by registry setting [UseLegacyMethodToSignScript]. Using PowerShell command...");
                    FileSigner.SignFileWithPowerShellCommand(filePath, tsUrlForAttempt, certificate, thumbprint, storeName, enforceTimestamping);
                }
                else
                {
                    _log?.LogInformation("Signing with Windows native method...");
                    try
                    {
                        // The signature embeds the chain without the root certificate.
                        FileSigner.SignFileWithNativeMethod(
                            FileSigner.SigningOption.AddFullCertificateChainExceptRoot,
                            filePath,
                            certificate,
                            tsUrlForAttempt,
                            enforceTimestamping);

                        _log?.LogInformation("Successfully signed with Windows native method");
                    }
                    catch (Exception ex)
                    {
                        _log?.LogInformation("Failed to sign the file using native method. [" + ex.Message + "]. Trying with PowerShell command...");
                        FileSigner.SignFileWithPowerShellCommand(filePath, tsUrlForAttempt, certificate, thumbprint, storeName, enforceTimestamping);
                    }
                }
            }

            // SignOnce captures certificate, and this check runs before its first call, so the
            // local function never sees null.
            if (certificate == null)
                throw new AlroRex.Exceptions.AuthenticodeSignatureException(
                    $"Cannot sign [{filePath}]: the code signing certificate with thumbprint [{thumbprint}] " +
                    $"was not found in store [LocalMachine\\{storeName}].");

            _log?.LogInformation($"Code signing certificate signature algorithm: {certificate.SignatureAlgorithm.FriendlyName}");

            // Provider details affect only the log lines, the warning and the error translation
            // below; they do not change which signing method runs.
            var providerInfo = GetPrivateKeyProviderInfo(certificate);
            _log?.LogInformation($"Code signing certificate private key provider: [{providerInfo.ProviderName}]" +
                $"{(providerInfo.ProviderType >= 0 ? $" [ProviderType={providerInfo.ProviderType}]" : string.Empty)}" +
                $" [CNG={providerInfo.IsCng}] [SupportsSha256={providerInfo.SupportsSha256}]");

            if (providerInfo.HasPrivateKey && !providerInfo.SupportsSha256)
            {
                _log?.LogWarning($"The code signing certificate's private key is held by the legacy provider [{providerInfo.ProviderName}], which cannot produce SHA-256 Authenticode signatures. Signing will fail until the certificate is re-keyed on a SHA-2 capable provider. See https://docs.vendor.example/ui-doc-certificate-not-suitable-for-code-signing");
            }

            try
            {
                try
                {
                    // The first attempt uses the caller's timestamp server, which may be empty.
                    SignOnce(timestampServerUrl);
                }
                catch (Exception ex) when (!string.IsNullOrEmpty(timestampServerUrl) && !enforceTimestamping)
                {
                    // A timestamp server that is unreachable, blocked or unauthorised must
                    // not fail the whole operation when timestamping isn't enforced. Retry
                    // the signature without timestamping.
                    _log?.LogWarning($"Failed to sign [{filePath}] with timestamping: {ex.Message}. Retrying without timestamping...");
                    try
                    {
                        // An empty URL signs without timestamping. If this retry fails, the
                        // failure is logged and rethrown, and the outer filter can still turn it
                        // into the provider guidance exception.
                        SignOnce(string.Empty);
                        _log?.LogWarning($"Note: [{filePath}] was signed without timestamping. Please see the following article to fix timestamping https://docs.vendor.example/ui-doc-timestamping-connection-failed");
                    }
                    catch (Exception retryEx)
                    {
                        _log?.LogException($"while signing [{filePath}] without timestamping (after timestamping failed)", retryEx);
                        throw;
                    }
                }
            }
            catch (Exception signingEx) when (providerInfo.HasPrivateKey && !providerInfo.SupportsSha256)
            {
                // Reaching here on a legacy CSP means signing failed — re-keying is the
                // only fix. Surface the actionable guidance instead of a raw OID/ASN1 error.
                _log?.LogDebug($"Underlying signing failure for [{filePath}]: {signingEx.Message}");
                // The original failure is logged only at debug level and is not attached as an
                // inner exception.
                throw new AlroRex.Exceptions.AuthenticodeSignatureException(BuildLegacyProviderSigningError(filePath, providerInfo));
            }
        }

        // An RSA code-signing key can produce SHA-256 Authenticode signatures only when it
        // lives on a SHA-2 capable provider: a CNG key storage provider (isCng) or the
        // "Microsoft Enhanced RSA and AES Cryptographic Provider" (PROV_RSA_AES = 24).
        // Other legacy CSP types predate SHA-2 and fail with 0x8009310B "ASN1 bad tag value met".
        private const int PROV_RSA_AES = 24;

        /// <summary>
        /// For example, (true, -1) gives true, (false, 24) gives true, and (false, 1) or (false,
        /// -1) gives false.
        /// </summary>
        internal static bool ProviderSupportsSha256(bool isCng, int providerType)
        {
            return isCng || providerType == PROV_RSA_AES;
        }

        /// <summary>
        /// Returns the defaults for a null certificate. Otherwise it tries the RSA private key
        /// object first: a CNG key sets IsCng and the provider name, and a CSP key sets the name
        /// and type. The certificate's PrivateKey property is checked only after that. Non-RSA keys
        /// match none of the branches and keep the defaults. On an exception, values set earlier
        /// remain; for example, HasPrivateKey may be true while IsCng stays false, which
        /// SignTextFile then treats as a non-SHA-256 provider.
        /// </summary>
        internal static PrivateKeyProviderInfo GetPrivateKeyProviderInfo(X509Certificate2 certificate)
        {
            var info = new PrivateKeyProviderInfo();
            if (certificate == null)
                return info;

            try
            {
                info.HasPrivateKey = certificate.HasPrivateKey;

                var rsa = certificate.GetRSAPrivateKey();
                if (rsa is System.Security.Cryptography.RSACng cng)
                {
                    info.IsCng = true;
                    // Falls back to "CNG" when the key handle is null.
                    info.ProviderName = cng.Key?.Provider.Provider ?? "CNG";
                }
                else if (rsa is System.Security.Cryptography.RSACryptoServiceProvider csp)
                {
                    info.ProviderName = csp.CspKeyContainerInfo.ProviderName;
                    info.ProviderType = csp.CspKeyContainerInfo.ProviderType;
                }
                else if (certificate.PrivateKey is System.Security.Cryptography.RSACryptoServiceProvider legacyCsp)
                {
                    // Same data as the CSP branch, read through the certificate's PrivateKey
                    // property instead.
                    info.ProviderName = legacyCsp.CspKeyContainerInfo.ProviderName;
                    info.ProviderType = legacyCsp.CspKeyContainerInfo.ProviderType;
                }
            }
            catch (Exception ex)
            {
                _log?.LogDebug("Unable to determine the code signing certificate private key provider: " + ex.Message);
            }

            return info;
        }

        /// <summary>
        /// A ProviderType of -1 omits the type. For example, a name with type 1 reads "'name'
        /// (legacy CSP, provider type 1)", while -1 gives just "'name'".
        /// </summary>
        internal static string BuildLegacyProviderSigningError(string filePath, PrivateKeyProviderInfo providerInfo)
        {
            var provider = providerInfo.ProviderType >= 0
                ? $"'{providerInfo.ProviderName}' (legacy CSP, provider type {providerInfo.ProviderType})"
                : $"'{providerInfo.ProviderName}'";

            return $"Cannot sign [{filePath}]: the code signing certificate's private key is held by {provider}, " +
                   $"which cannot produce SHA-256 Authenticode signatures (signing fails with 'ASN1 bad tag value met' / 0x8009310B). " +
                   $"Re-issue or re-key the certificate so its private key uses a SHA-2 capable provider, " +
                   $"such as the 'Microsoft Enhanced RSA and AES Cryptographic Provider' or a CNG 'Microsoft Software Key Storage Provider'. " +
                   $"See https://docs.vendor.example/ui-doc-certificate-not-suitable-for-code-signing";
        }

        /// <summary>
        /// Generates an object representing the certificate hashing algorithm for the new certificate
        /// </summary>
        /// <returns>Signing Algot</returns>
        private static CObjectId GetHashAlgorithm()
        {
            _log?.LogDebug($"Get Hash Algo");

            // SHA512 becomes the hash algorithm for the self-signed certificate's own signature.
            var hashAlgo = new CObjectId();
            hashAlgo.InitializeFromAlgorithmName(ObjectIdGroupId.XCN_CRYPT_HASH_ALG_OID_GROUP_ID,
                                           ObjectIdPublicKeyFlags.XCN_CRYPT_OID_INFO_PUBKEY_ANY,
                                           AlgorithmFlags.AlgorithmFlagsNone, "SHA512");

            return hashAlgo;
        }

        /// <summary>
        /// Generates an object representing the enhanced key usage for the Code Signing requirement
        /// </summary>
        /// <returns></returns>
        private static CX509ExtensionEnhancedKeyUsage GetEnhancedKeyUsage()
        {
            _log?.LogDebug($"Get Enhanced key usage");

            var objectId = new CObjectId();
            // This is the only usage placed in the certificate. IsCodeSigning tests for the same
            // OID, so certificates made here pass the code-signing checks.
            objectId.InitializeFromValue("1.3.6.1.5.5.7.3.3"); // Code signing. any other see : https://msdn.microsoft.com/en-us/library/windows/desktop/aa378132(v=vs.85).aspx

            var objectIds = new CObjectIds();
            objectIds.Add(objectId);

            var enhancedKeyUsage = new CX509ExtensionEnhancedKeyUsage();
            enhancedKeyUsage.InitializeEncode(objectIds);

            return enhancedKeyUsage;
        }


        /// <summary>
        /// Generate a PrivateKey object with CX509PrivateKey for later use when generating the certificate
        /// </summary>
        /// <returns>PrivateKey object</returns>
        private static CX509PrivateKey GetNewPrivateKey(int keyLength)
        {
            _log?.LogDebug($"Get new private key");

            // Every property must be set before Create, as the comment below notes.
            IX509PrivateKey privateKey = new CX509PrivateKey();
            // Plaintext export is allowed, which CreatePFX needs to include the key.
            privateKey.ExportPolicy = X509PrivateKeyExportFlags.XCN_NCRYPT_ALLOW_PLAINTEXT_EXPORT_FLAG;
            privateKey.KeySpec = X509KeySpec.XCN_AT_SIGNATURE;
            // Lengths are raised to at least 1024: 512 becomes 1024, and 4096 stays 4096. A
            // 1024-bit result would still get Weak_Private_Key from CheckCertificateValidity,
            // which requires 2048 for RSA.
            privateKey.Length = Math.Max(1024, keyLength);
            // Key will be stored in local machine store
            privateKey.MachineContext = true;
            // The key is created on this named software key storage provider.
            privateKey.ProviderName = "Microsoft Software Key Storage Provider";
            privateKey.Create(); // Note: IT IS VERY IMPORTANT THAT THIS COMMAND GET CALLED HERE ON THE PRIVATE KEY BECAUSE THIS LOCKS THE PROVIDER SETTINGS BECAUSE ONCE THE PROVIDER HAS BEEN SET ON THE PRIVATEKEY IT CAN'T BE CHANGED 

            _log?.LogDebug($"Private key created");

            return (CX509PrivateKey)privateKey;
        }

        /// <summary>
        /// Generate a CX509Certificate request object that will be used when genertating the certificate
        /// </summary>
        /// <param name="dn">Subject name of the certificate</param>
        /// <param name="enhancedKeyUsage">Requirements of the certificate</param>
        /// <param name="hashAlgo">Hasing algorithm of the certificate</param>
        /// <returns>Certificate request object</returns>
        private static CX509CertificateRequestCertificate GetCertificateRequest(
            CX500DistinguishedName dn,
            CX509ExtensionEnhancedKeyUsage enhancedKeyUsage,
            CObjectId hashAlgo,
            int lifetime,
            int keyLength
            )
        {
            _log?.LogDebug($"Get cert request ({lifetime} years, {keyLength} bits)");

            var request = new CX509CertificateRequestCertificate();
            // The machine context matches the key's MachineContext = true; both the request and
            // the key belong to the machine.
            request.InitializeFromPrivateKey(X509CertificateEnrollmentContext.ContextMachine, GetNewPrivateKey(keyLength), "");
            request.Subject = dn; // with the name cn
            // Subject and issuer are equal, which is what makes IsSelfSigned return true and
            // ImportCertificateIntoWsus add the certificate to Root.
            request.Issuer = dn; // These for self-signed cert 

            // NotBefore tied to now (backdated by NotBeforeBackdateMinutes) so the
            // validity window follows whatever the system clock currently says.
            DateTime now = DateTime.Now.ToUniversalTime();
            // For example, at 12:00 UTC with a lifetime of 2, NotBefore is 11:55 UTC and NotAfter
            // is 12:00 UTC two years later; only the start is backdated.
            request.NotBefore = now.AddMinutes(-NotBeforeBackdateMinutes);
            request.NotAfter = now.AddYears(lifetime);

            request.X509Extensions.Add((CX509Extension)enhancedKeyUsage);
            request.HashAlgorithm = hashAlgo;
            // Encode runs last, after the validity dates, extension and hash algorithm are set, so
            // all of them go into the request.
            request.Encode();

            return request;
        }

        private static void InstallCertificate(string certFile, StoreName store)
        {
            // Exceptions from loading the file are not caught here and propagate to the caller;
            // only the store operation in the other overload is guarded.
            X509Certificate2 cert = new X509Certificate2(certFile);
            InstallCertificate(cert, store);
        }

        /// <summary>
        /// Adds the certificate to the chosen LocalMachine store. Errors are logged rather than
        /// thrown, so callers carry on to their next step.
        /// </summary>
        public static void InstallCertificate(X509Certificate2 certificate, StoreName store)
        {
            try
            {
                using (X509Store certStore = new X509Store(store, StoreLocation.LocalMachine))
                {
                    certStore.Open(OpenFlags.ReadWrite);
                    certStore.Add(certificate);
                    certStore.Close();
                }
            }
            catch (Exception exc)
            {
                _log?.LogError($"An error occurred while installing the certificate in WSUS: " + exc.Message);
            }
        }

        /// <summary>
        /// Check whether the certificate has Code Signing usage
        /// </summary>
        /// <param name="certificate"></param>
        /// <returns></returns>
        public static bool IsCodeSigning(X509Certificate2 certificate)
        {
            // Returns true at the first EKU extension that lists the code-signing OID. A
            // certificate with no EKU extension returns false.
            var extensions = certificate.Extensions.GetEnumerator();

            while (extensions.MoveNext())
            {
                var extension = extensions.Current;
                
                // An exact type comparison rather than an is check, so only an
                // X509EnhancedKeyUsageExtension instance is inspected.
                if (extension.GetType() != typeof(X509EnhancedKeyUsageExtension))     // # 2.5.29.37
                    continue;

                var eku = (X509EnhancedKeyUsageExtension)extension; 
                var oids = eku.EnhancedKeyUsages.GetEnumerator();

                while (oids.MoveNext()) 
                {
                    var oid = oids.Current;
                    
                    if (oid.Value == "1.3.6.1.5.5.7.3.3") // Code Signing
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns false when the file cannot be loaded, which callers cannot tell apart from "not
        /// self-signed".
        /// </summary>
        public static bool IsSelfSigned(string certFilePath)
        {

            try
            {
                X509Certificate2 certificate = new X509Certificate2(certFilePath);
                return IsSelfSigned(certificate);
            }
            catch (Exception exc)
            {
                _log?.LogError($"An error occurred while determining if the certificate is self-signed: " + exc.Message);
            }

            return false;
        }

        public static bool IsSelfSigned(X509Certificate2 certificate)
        {
            try
            {
                // Only the distinguished-name strings are compared, case-insensitively; no
                // signature is checked. A certificate issued by a different authority with an
                // identical name also counts as self-signed.
                return string.Compare(certificate.SubjectName.Name, certificate.IssuerName.Name, StringComparison.OrdinalIgnoreCase) == 0;
            }
            catch (Exception exc)
            {
                _log?.LogError($"An error occurred while determining if the certificate is self-signed: " + exc.Message);
            }

            return false;
        }

        /// <summary>
        /// Returns false on any error, which cannot be told apart from "not present".
        /// </summary>
        public static bool IsInCertStore(X509Certificate2 certificate, StoreName store)
        {
            var inStore = false;

            try
            {
                X509Store certStore = new X509Store(store, StoreLocation.LocalMachine);
                certStore.Open(OpenFlags.ReadWrite);
                inStore = certStore.Certificates.Contains(certificate);
                certStore.Close();
            }
            catch (Exception exc)
            {
                _log?.LogError($"An error occurred while searching for a certificate in the Windows Certificate Store: " + exc.Message);
            }

            return inStore;
        }

        /// <summary>
        /// The chain uses machine context. Errors are listed only when Build fails, one entry per
        /// chain element: the subject, then ": status : info" for each status, for example "CN=X:
        /// UntrustedRoot : …". Elements without a status still get an entry containing just their
        /// subject.
        /// </summary>
        public static List<string> GetCertificateValidationErrors(X509Certificate2 certificate)
        {
            var errors = new List<string>();

            var chain = new X509Chain(true);
            if (!chain.Build(certificate))
            {
                foreach (X509ChainElement chainElement in chain.ChainElements)
                {
                    var error = chainElement.Certificate.Subject;

                    foreach (var chainStatus in chainElement.ChainElementStatus)
                    {
                        error += $": {chainStatus.Status} : {chainStatus.StatusInformation}";
                    }

                    errors.Add(error);
                }
            }

            return errors;
        }

        /// <summary>
        /// Nothing is caught here; failures from reading the file reach the caller.
        /// </summary>
        public static X509Certificate GetCertificateFromSignedFile(string filePath)
        {
            return X509Certificate.CreateFromSignedFile(filePath);
        }

        /// <summary>
        /// Opens the file's embedded PKCS#7 signature, copies out the encoded message, decodes it
        /// with SignedCms, and returns the signing time from the first countersigner that has one.
        /// Every failure, including a file with no such countersignature attribute, ends in
        /// InvalidOperationException.
        /// </summary>
        public static DateTime GetSigningTime(string filename)
        {
            const int CERT_QUERY_OBJECT_FILE = 0x00000001;
            const int CERT_QUERY_CONTENT_FLAG_PKCS7_SIGNED = 1 << 8;
            const int CERT_QUERY_CONTENT_FLAG_PKCS7_UNSIGNED = 1 << 9;
            const int CERT_QUERY_CONTENT_FLAG_PKCS7_SIGNED_EMBED = 1 << 10;
            const int CERT_QUERY_FORMAT_FLAG_ALL = (1 << 1) | (1 << 2) | (1 << 3);

            // The handles start at zero so the finally block closes only what CryptQueryObject
            // actually returned.
            IntPtr pCertStore = IntPtr.Zero;
            IntPtr pCryptMsg = IntPtr.Zero;
            IntPtr ppvContext = IntPtr.Zero;
            int dwMsgAndCertEncodingType;
            int dwContentType;
            int dwFormatType;

            // The file name is passed as an HGLOBAL UTF-16 copy from Marshal.StringToHGlobalUni,
            // freed with the returned store and message handles when done.
            IntPtr pFileName = Marshal.StringToHGlobalUni(filename);
            try
            {
                bool bResult = WinCrypt.CryptQueryObject(
                    CERT_QUERY_OBJECT_FILE,
                    pFileName,
                    CERT_QUERY_CONTENT_FLAG_PKCS7_SIGNED | CERT_QUERY_CONTENT_FLAG_PKCS7_UNSIGNED | CERT_QUERY_CONTENT_FLAG_PKCS7_SIGNED_EMBED,
                    CERT_QUERY_FORMAT_FLAG_ALL,
                    0,
                    out dwMsgAndCertEncodingType,
                    out dwContentType,
                    out dwFormatType,
                    out pCertStore,
                    out pCryptMsg,
                    out ppvContext);

                if (!bResult)
                    throw new InvalidOperationException($"CryptQueryObject: Error {Marshal.GetLastWin32Error()}");

                // A two-call pattern: the first call passes no buffer and receives the size in
                // cbData, and the second fills a byte array of that size.
                int cbData = 0;

                bResult = WinCrypt.CryptMsgGetParam(
                  pCryptMsg,
                  29,
                  0,
                  IntPtr.Zero,
                  ref cbData);

                if (!bResult)
                    throw new InvalidOperationException($"Error while getting the size of the encoded message: {Marshal.GetLastWin32Error()}");

                var pbData = new byte[cbData];

                bResult = WinCrypt.CryptMsgGetParam(
                  pCryptMsg,
                  29,
                  0,
                  pbData,
                  ref cbData);

                if (!bResult)
                    throw new InvalidOperationException($"Error while getting the encoded message: {Marshal.GetLastWin32Error()}");

                var signedCms = new SignedCms();
                signedCms.Decode(pbData);

                foreach (var si in signedCms.SignerInfos)
                {
                    foreach (var unsignedAttr in si.UnsignedAttributes)
                    {
                        // Countersigners are searched only when this unsigned attribute is
                        // present. A timestamp stored under any other attribute OID leads to the
                        // "not found" exception.
                        if (unsignedAttr.Oid.Value == "1.2.840.113549.1.9.6") // Countersignature
                        {
                            foreach (var counterSignerInfo in si.CounterSignerInfos)
                            {
                                foreach (var signedAttr in counterSignerInfo.SignedAttributes)
                                {
                                    if (signedAttr.Oid.Value == "1.2.840.113549.1.9.5") // Signing Time
                                    {
                                        // Only the first value of the attribute is read, and the
                                        // first match wins.
                                        var signingTime = (Pkcs9SigningTime)signedAttr.Values[0];
                                        return signingTime.SigningTime;
                                    }
                                }
                            }
                        }
                    }
                }

                throw new InvalidOperationException("Signing time attribute not found.");
            }
            finally
            {
                // Runs on success and on every throw, so the copied file name and any opened
                // handles are always released.
                Marshal.FreeHGlobal(pFileName);
                if (pCryptMsg != IntPtr.Zero)
                    WinCrypt.CryptMsgClose(pCryptMsg);
                if (pCertStore != IntPtr.Zero)
                    WinCrypt.CertCloseStore(pCertStore, 0);
            }
        }

        /// <summary>
        /// Looks the service up through WMI and changes a Disabled start mode to Manual. A non-zero
        /// result code is thrown inside the try and only logged. If the service does not exist the
        /// loop does nothing, so the method never throws to its caller.
        /// </summary>
        public static void TestWsusCertService()
        {
            try
            {
                const string query = "SELECT * from Win32_Service WHERE Name = 'WSusCertServer'";
                var searcher = new ManagementObjectSearcher(query);
                var resultCollection = searcher.Get();

                foreach (ManagementObject service in resultCollection)
                {
                    var serviceMode = Convert.ToString(service.GetPropertyValue("StartMode"));
                    
                    if (serviceMode == "Disabled")
                    {
                        var methodParameters = service.GetMethodParameters("ChangeStartMode");
                        methodParameters["StartMode"] = "Manual";

                        var output = service.InvokeMethod("ChangeStartMode", methodParameters, null);

                        var resultCode = Convert.ToInt32(output["returnValue"]);

                        if (resultCode != 0)
                        {
                            throw new InvalidOperationException("ChangeStartMode method error code " + resultCode);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"We were unable to validate that the WsusCertService service is enabled. Please enable the service if it is disabled." + ex.Message);
            }
        }

        private static void TestAllowSelfSigned()
        {
            // Sets a DWORD of 1 under the given key. The write swallows errors, so without
            // sufficient rights the value is silently left unchanged.
            WriteRegistryDWordValue(@"SOFTWARE\Microsoft\Update Services\Server\Setup", "EnableSelfSignedCertificates", 1);
        }

        /// <summary>
        /// IsValid follows cert.Verify(), but the error list comes from a separate chain build in
        /// GetCertificateValidationErrors, which adds nothing if that build succeeds. IsValid can
        /// therefore be false with an empty error list.
        /// </summary>
        public static CertificateVerificationResult VerifyCertificate(X509Certificate2 cert)
        {
            var result = new CertificateVerificationResult();

            if (!cert.Verify())
            {
                result.IsValid = false;
                result.Errors.AddRange(GetCertificateValidationErrors(cert));
            }
            else
            {
                result.IsValid = true;
            }

            return result;
        }

        private static void WriteRegistryDWordValue(string baseKey, string valueName, int data)
        {
            try
            {
                using (RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine)
                {
                    // CreateSubKey opens the key if it exists, or creates it, and returns it
                    // writable.
                    using (RegistryKey subkey = hklm.CreateSubKey(baseKey))
                    {
                        subkey.SetValue(valueName, data, Microsoft.Win32.RegistryValueKind.DWord);
                    }
                }
            }
            catch 
            {
                
            }
        }

        /// <summary>
        /// Reads a value under a LocalMachine key. A missing key makes OpenSubKey return null, and
        /// the resulting exception is caught, giving the default. A value that is not a DWORD also
        /// fails the cast and gives the default; for example, a string "1" returns 0, so
        /// SignTextFile keeps the native method.
        /// </summary>
        private static int GetRegistryValueAsInteger(string keyName, string valueName, int defaultData)
        {
            try
            {
                using (RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine)
                {
                    using (RegistryKey key = hklm.OpenSubKey(keyName))
                    {
                        return (int)key.GetValue(valueName, defaultData);
                    }
                }
            }
            catch
            {

            }

            return defaultData;
        }

        private static string SanitizeFileName(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
                return "certificate";

            // Remove invalid file name characters
            var invalidChars = Path.GetInvalidFileNameChars();
            // Splits on invalid characters with RemoveEmptyEntries and rejoins with "_". A run of
            // invalid characters becomes a single underscore, and leading or trailing ones vanish.
            // For example, "CN=A//B" becomes "CN=A_B" and then "A_B".
            var sanitized = string.Join("_", fileName.Split(invalidChars, StringSplitOptions.RemoveEmptyEntries));

            // Remove the distinguished name attribute prefixes
            sanitized = sanitized.Replace("CN=", "").Replace("O=", "").Replace("OU=", "");

            // Provide fallback name if empty
            if (string.IsNullOrWhiteSpace(sanitized))
                return "certificate";

            // Example: "CN=Build Signer, O=Example" becomes "Build Signer, Example". A subject
            // made only of prefixes and invalid characters falls back to "certificate".
            return sanitized;
        }
    }
}
