/*
 * Signs a file with an Authenticode signature in one of two ways: a P/Invoke call to the CryptUI
 * signing wizard with its UI turned off, or the PowerShell Set-AuthenticodeSignature cmdlet run in
 * process. The native path fills a sign-info struct that points at an extended-info struct holding
 * the hash algorithm. It copies both into CoTaskMem, makes the call, and then frees the strings
 * and memory in nested order. The PowerShell path builds the command, invokes it, checks the first
 * returned signature object, and logs the output. Any failure surfaces as
 * AuthenticodeSignatureException. Both paths write to a static logger set by ConfigureLogger, and
 * enforceTimestamping changes how each treats failure.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using AlroRex.Exceptions;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Crypto
{
    /// <summary>
    /// All members are static, so the logger is shared by every caller and every signing call in
    /// the process.
    /// </summary>
    internal class FileSigner
    {
        /// <summary>
        /// Stays null until ConfigureLogger receives a non-null factory, and every log call uses ?.
        /// so logging is silently skipped before then.
        /// </summary>
        private static VelverenLogger _log;

        /// <summary>
        /// Copied into pszHashAlg of the extended-info struct and sent to native code as an ANSI
        /// string.
        /// </summary>
        private const string HASH_ALGO = "2.16.840.1.101.3.4.2.1";

        [DllImport("crypt32.dll", SetLastError = false)]
        static extern IntPtr CryptFindOIDInfo(UInt32 dwKeyType, IntPtr pvKey, UInt32 dwGroupId);
        
        /// <summary>
        /// SetLastError = true makes the runtime record the thread's Win32 error after this call,
        /// which GetLastWin32Error later reads.
        /// </summary>
        [DllImport("cryptui.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool CryptUIWizDigitalSign(uint dwFlags,
                                        IntPtr hwndParentNotUsed,
                                        IntPtr pwszWizardTitleNotUsed,
                                        IntPtr pDigitalSignInfo,
                                        IntPtr ppSignContextNotUsed);

        [Flags]
        private enum SignInfoSubjectChoice : uint
        {
            CRYPTUI_WIZ_DIGITAL_SIGN_SUBJECT_FILE = 0x00000001,
        }
        
        [Flags]
        private enum SignInfoCertChoice : uint
        {
            CRYPTUI_WIZ_DIGITAL_SIGN_CERT = 0x00000001,
        }
        [Flags]
        private enum SignInfoAdditionalCertChoice : uint
        {
            CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN = 0x00000001,
            CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN_NO_ROOT = 0x00000002,
        }

        [Flags]
        private enum CryptUIFlags : uint
        {
            CRYPTUI_WIZ_NO_UI = 0x00000001,
        }

        /// <summary>
        /// Public choice of which certificates go into the signature, mapped to the native flag
        /// value by GetCertChoiceFromSigningOption.
        /// </summary>
        public enum SigningOption
        {
            AddOnlyCertificate,
            AddFullCertificateChain,
            AddFullCertificateChainExceptRoot
        }

        /// <summary>
        /// Sequential layout must match the native field order exactly because StructureToPtr
        /// copies it field by field; each LPWStr field becomes a newly allocated native string that
        /// only DestroyStructure frees.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct CRYPTUI_WIZ_DIGITAL_SIGN_INFO
        {
            public uint dwSize;
            public uint dwSubjectChoice;

            //CRYPT_UPDATE_SUBJECT_PWSZ_FILE
            [MarshalAs(UnmanagedType.LPWStr)]
            public string pwszFileName;
            public uint dwSigningCertChoice;
            /// <summary>
            /// Raw pointer to the certificate context; the struct does not hold the managed
            /// certificate, which has to stay alive until the native call returns.
            /// </summary>
            public IntPtr pSigningCertContext;

            [MarshalAs(UnmanagedType.LPWStr)]
            public string pwszTimestampURL;
            /// <summary>
            /// Holds 0 for no extra certificates, or one of the SignInfoAdditionalCertChoice
            /// values.
            /// </summary>
            public uint dwAdditionalCertChoice;
            /// <summary>
            /// Points to a separately allocated extended-info block that SignFileWithNativeMethod
            /// frees after the call.
            /// </summary>
            public IntPtr pSignExtInfo;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO
        {
            public uint dwSize;
            public uint dwAttrFlagsNotUsed;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string pwszDescription;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string pwszMoreInfoLocation;
            /// <summary>
            /// ANSI rather than wide, unlike the other string fields, so the hash OID reaches
            /// native code as single-byte characters.
            /// </summary>
            [MarshalAs(UnmanagedType.LPStr)]
            public string pszHashAlg;
            public IntPtr pwszSigningCertDisplayStringNotUsed;
            public IntPtr hAdditionalCertStoreNotUsed;
            public IntPtr psAuthenticatedNotUsed;
            public IntPtr psUnauthenticatedNotUsed;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct CRYPT_ATTR_BLOB
        {
            public uint cbData;
            public IntPtr pbData;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct CRYPT_OID_INFO
        {
            public uint cbSize;
            [MarshalAs(UnmanagedType.LPStr)]
            public string pszOID;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string pwszName;
            public uint dwGroupId;
            public AnonymousUnion Union1;
            public CRYPT_ATTR_BLOB ExtraInfo;
        }

        /// <summary>
        /// All three fields sit at offset 0 and share the same four bytes, so writing one
        /// overwrites the others.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        private struct AnonymousUnion
        {
            [FieldOffset(0)]
            public uint dwValue;
            [FieldOffset(0)]
            public uint Algid;
            [FieldOffset(0)]
            public uint dwLength;
        }

        public static void ConfigureLogger(ILoggerFactory loggerFactory)
        {
            // A null factory leaves _log null, which turns off logging instead of throwing.
            _log = loggerFactory?.CreateInstance(nameof(FileSigner));
        }

        /// <summary>
        /// Throws only for failures that ShouldMaskNonFatalSigningError does not mask; a masked
        /// failure returns normally, like a success.
        /// </summary>
        public static void SignFileWithNativeMethod(SigningOption signingOpt, string fileName, X509Certificate2 certificate, string timeStampServerUrl, bool enforceTimestamping)
        {
            bool signingSuccessful;
            IntPtr signInfoPtr = IntPtr.Zero;
            try
            {
                // An empty URL becomes null, so the native struct gets a null pointer instead of a
                // pointer to an empty string.
                string timestampServer = null;
                if (!string.IsNullOrEmpty(timeStampServerUrl))
                {
                    timestampServer = timeStampServerUrl;
                }
                // Get the struct for the signing info
                CRYPTUI_WIZ_DIGITAL_SIGN_INFO signInfoStruct = InitSignInfoStruct(fileName, certificate, timestampServer, signingOpt);
                // The managed struct is copied into unmanaged memory because the native API takes
                // a pointer; the finally block frees this buffer.
                signInfoPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(signInfoStruct));
                // fDeleteOld is false because the buffer is freshly allocated and holds no earlier
                // strings that would need freeing.
                Marshal.StructureToPtr(signInfoStruct, signInfoPtr, false);

                // Both the parent window and the wizard title are zero, and the NO_UI flag
                // suppresses the wizard dialog.
                signingSuccessful = CryptUIWizDigitalSign((uint)CryptUIFlags.CRYPTUI_WIZ_NO_UI, IntPtr.Zero, IntPtr.Zero, signInfoPtr, IntPtr.Zero);

                //Cleanup
                if (signInfoStruct.pSignExtInfo != IntPtr.Zero)
                {
                    // Frees the native description, more-info and hash strings of the extended
                    // block before freeing the block itself; the outer struct only holds its
                    // address.
                    Marshal.DestroyStructure(signInfoStruct.pSignExtInfo, typeof(CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO));
                    Marshal.FreeCoTaskMem(signInfoStruct.pSignExtInfo);
                }

                // A false return is the only failure signal; the error code is read afterward for
                // classification.
                if (!signingSuccessful)
                {
                    // This call might return 0 or ERROR_SUCCESS, but signingSuccessful is still false, false indictes an error
                    uint error = GetLastWin32Error();
                    // When masking applies, the method returns without throwing, so the caller
                    // cannot tell this outcome from a successful signing.
                    if (ShouldMaskNonFatalSigningError(error, enforceTimestamping))
                    {
                        return;
                    }

                    // The message carries only the numeric code, for example "Error 2147500037"
                    // for a code stored as 0x80004005.
                    throw new Exception(string.Format("Error {0}", error));
                }
            }
            finally
            {
                // Skipped when the exception came before allocation, for example from
                // InitSignInfoStruct, so no zero pointer is freed.
                if (signInfoPtr != IntPtr.Zero)
                {
                    try
                    {
                        // Frees the native copies of the file name and timestamp URL strings that
                        // StructureToPtr allocated.
                        Marshal.DestroyStructure(signInfoPtr, typeof(CRYPTUI_WIZ_DIGITAL_SIGN_INFO));
                    }
                    catch
                    {
                        // Best-effort cleanup; preserve the exception that brought us here.
                    }
                    // Runs even if DestroyStructure threw, so the outer buffer is always released
                    // once allocated.
                    Marshal.FreeCoTaskMem(signInfoPtr);
                }
            }
        }

        /// <summary>
        /// Returns a struct whose pSignExtInfo already owns unmanaged memory, so the caller must
        /// destroy and free that pointer.
        /// </summary>
        private static CRYPTUI_WIZ_DIGITAL_SIGN_INFO InitSignInfoStruct(string fileName, X509Certificate2 signingCert, string timeStampServerUrl, SigningOption signingOpt)
        {
            CRYPTUI_WIZ_DIGITAL_SIGN_INFO signInfoStruct = new CRYPTUI_WIZ_DIGITAL_SIGN_INFO();
            // The native API reads dwSize to learn the struct size, so it is taken from the
            // marshaled layout and not hard-coded.
            signInfoStruct.dwSize = (uint)Marshal.SizeOf(signInfoStruct);
            signInfoStruct.dwSubjectChoice = (uint)SignInfoSubjectChoice.CRYPTUI_WIZ_DIGITAL_SIGN_SUBJECT_FILE;
            signInfoStruct.pwszFileName = fileName;

            signInfoStruct.dwSigningCertChoice = (uint)SignInfoCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_CERT;
            // Handle throws or is invalid if signingCert is null or disposed, and no check is made
            // here.
            signInfoStruct.pSigningCertContext = signingCert.Handle;

            // May be null, which passes a null URL into the native call.
            signInfoStruct.pwszTimestampURL = timeStampServerUrl;
            // Folds the public enum into the native additional-certificate flag.
            signInfoStruct.dwAdditionalCertChoice = GetCertChoiceFromSigningOption(signingOpt);

            var signInfoExtendedStruct = InitSignInfoExtendedStruct();
            // Allocated here but freed in SignFileWithNativeMethod after the signing call, because
            // native code reads it during that call.
            IntPtr signInfoExtendedPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(signInfoExtendedStruct));
            // fDeleteOld is false because the freshly allocated block has no prior strings to
            // free.
            Marshal.StructureToPtr(signInfoExtendedStruct, signInfoExtendedPtr, false);
            signInfoStruct.pSignExtInfo = signInfoExtendedPtr;

            return signInfoStruct;
        }

        /// <summary>
        /// Maps each SigningOption to its native flag; AddOnlyCertificate yields 0, and any value
        /// outside the enum, such as (SigningOption)7, falls to the default.
        /// </summary>
        private static uint GetCertChoiceFromSigningOption(SigningOption signingOpt)
        {
            uint certChoice = 0;

            switch (signingOpt)
            {
                case SigningOption.AddOnlyCertificate:
                    // Zero sets no add-chain flag, so only the signing certificate is added.
                    certChoice = 0;
                    break;
                case SigningOption.AddFullCertificateChain:
                    certChoice = (uint)SignInfoAdditionalCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN; // Only the signing certificate and any other certificates in the chain are included.
                    break;
                case SigningOption.AddFullCertificateChainExceptRoot:
                    certChoice = (uint)SignInfoAdditionalCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN_NO_ROOT;
                    break;
                // An undefined option gets the same chain-without-root behavior as
                // AddFullCertificateChainExceptRoot instead of an error.
                default:
                    certChoice = (uint)SignInfoAdditionalCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN_NO_ROOT;
                    break;
            }

            return certChoice;
        }

        /// <summary>
        /// Description and more-info are empty strings rather than null, so native code receives
        /// pointers to empty strings for them.
        /// </summary>
        private static CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO InitSignInfoExtendedStruct()
        {
            CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO signInfoExtendedStruct = new CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO();
            signInfoExtendedStruct.dwSize = (uint)Marshal.SizeOf(signInfoExtendedStruct);
            signInfoExtendedStruct.dwAttrFlagsNotUsed = 0;
            signInfoExtendedStruct.pwszDescription = string.Empty;
            signInfoExtendedStruct.pwszMoreInfoLocation = string.Empty;
            signInfoExtendedStruct.pszHashAlg = null;
            signInfoExtendedStruct.pwszSigningCertDisplayStringNotUsed = IntPtr.Zero;
            signInfoExtendedStruct.hAdditionalCertStoreNotUsed = IntPtr.Zero;
            signInfoExtendedStruct.psAuthenticatedNotUsed = IntPtr.Zero;
            signInfoExtendedStruct.psUnauthenticatedNotUsed = IntPtr.Zero;

            // Overwrites the null set above; the constant is the value that reaches native code.
            signInfoExtendedStruct.pszHashAlg = HASH_ALGO;

            return signInfoExtendedStruct;
        }

        /// <summary>
        /// Returns the error recorded for the last P/Invoke made with SetLastError = true on this
        /// thread.
        /// </summary>
        private static uint GetLastWin32Error()
        {
            int error = Marshal.GetLastWin32Error();
            // The unchecked cast keeps the bit pattern, so int -2147467259 becomes 2147500037,
            // written 0x80004005, which lets the codes be compared as hex literals.
            return (uint)error;
        }

        /// <summary>
        /// Returns true only when enforceTimestamping is false and the code is one of three listed
        /// values; every other code, including 0, is fatal.
        /// </summary>
        internal static bool ShouldMaskNonFatalSigningError(uint win32Error, bool enforceTimestamping)
        {
            // When timestamping is enforced, every wizard failure is treated as fatal.
            if (enforceTimestamping)
            {
                return false;
            }

            // Exact matches only; codes that differ in any bit are not masked.
            return win32Error == 0x80004005u
                || win32Error == 0x80070001u
                || win32Error == 0x80072EE7u;
        }

        //Uses the Powershell's Set-Authenticode cmdlet to sign the specified file.
        public static void SignFileWithPowerShellCommand(string filePath, string timestampServerUrl, X509Certificate2 certificate, string thumbprint, string storeName, bool enforceTimestamping)
        {
            string missingTimestamperMessage = "Signing is enforced but the TimeStamperCertificate is null.  Please check the configured timestamp server and try again.";
            // missingTimestamperMessage doubles as the exception text thrown by EnsurePowerShellSigningSucceeded. The
            // catch block compares against it to pick the help link, so both uses must keep the
            // same string.
            using (PowerShell powershellEngine = PowerShell.Create())
            {
                // The command must be added before Invoke; the engine holds only this one command.
                AddAuthenticodeSignatureCommand(powershellEngine, filePath, timestampServerUrl, certificate);
                // Logs whether a timestamp server is set, not its URL, along with the thumbprint
                // and store name.
                LogPowerShellSigningParameters(filePath, timestampServerUrl, certificate, storeName, enforceTimestamping);

                try
                {
                    // With ErrorAction Stop, a cmdlet error ends the pipeline and Invoke throws
                    // into the catch below.
                    Collection<PSObject> results = powershellEngine.Invoke();
                    // Runs before the logging calls, so a bad status or missing timestamp jumps
                    // straight to the catch and skips result and stream logging.
                    EnsurePowerShellSigningSucceeded(results, timestampServerUrl, enforceTimestamping, missingTimestamperMessage);
                    // The logging helpers catch their own exceptions, so a logging fault cannot
                    // turn a completed signing into a failure.
                    LogResult(results);
                    LogStreams(powershellEngine);
                    _log?.LogInformation("PowerShell successfully signed the file.");
                }
                catch(Exception e)
                {
                    // Log the error
                    string err = "while signing the file";
                    // Prefers the pipeline's recorded failure reason, then the first error record,
                    // and falls back to the caught exception e.
                    Exception origException = null;
                    if (powershellEngine.InvocationStateInfo.Reason != null)
                    {
                        origException = powershellEngine.InvocationStateInfo.Reason;
                    }
                    else if (powershellEngine.Streams.Error.Any())
                    {
                        origException = powershellEngine.Streams.Error[0].Exception;
                    }
                    else
                    {
                        origException = e;
                    }

                    if (origException != null)
                    {
                        // A case-insensitive match with the enforcement message picks the
                        // timestamp help link; any other message picks the certificate-suitability
                        // link.
                        string uidocLink = origException.Message.Equals(missingTimestamperMessage, StringComparison.OrdinalIgnoreCase) ? "https://docs.example/ui-doc-timestamp-failure" : "https://docs.example/ui-doc-certificate-not-suitable-for-code-signing";
                        _log?.LogException(err, origException, uidocLink);
                        err += $": {origException.Message}";
                    }
                    else
                    {
                        _log?.LogError("An error occurred " + err);
                    }

                    // Only the text goes to the new exception, for example "while signing the
                    // file: The file was not signed. …"; the original exception is logged but not
                    // attached.
                    throw new AuthenticodeSignatureException(err);
                }
            }
        }

        //Adds the required packages for the Set-Authenticode command
        internal static void AddAuthenticodeSignatureCommand(PowerShell powerShellEngine, string filePath, string timestampServerUrl, X509Certificate2 certificate)
        {
            // SHA256 is fixed here whatever HASH_ALGO is, and LiteralPath passes the path without
            // wildcard expansion.
            powerShellEngine.Commands.AddCommand("Set-AuthenticodeSignature")
                .AddParameter("LiteralPath", filePath)
                .AddParameter("HashAlgorithm", "SHA256")
                .AddParameter("Certificate", certificate)
                .AddParameter("ErrorAction", ActionPreference.Stop);

            // Commands.AddParameter attaches to the last added command, so TimestampServer joins
            // Set-AuthenticodeSignature only when a URL is given.
            if (!String.IsNullOrEmpty(timestampServerUrl))
            {
                powerShellEngine.Commands.AddParameter("TimestampServer", timestampServerUrl);
            }
        }

        private static void LogPowerShellSigningParameters(string filePath, string timestampServerUrl, X509Certificate2 certificate, string storeName, bool enforceTimestamping)
        {
            _log?.LogDebug($"PowerShell signing command: Set-AuthenticodeSignature [LiteralPath={filePath}] [TimestampServerConfigured={!String.IsNullOrEmpty(timestampServerUrl)}] [CertificateThumbprint={certificate?.Thumbprint}] [Store={storeName}] [EnforceTimestamping={enforceTimestamping}]");
        }

        /// <summary>
        /// Three checks run in order: a result exists, its Status is Valid, and, with a URL
        /// configured and enforcement on, a timestamper certificate is present.
        /// </summary>
        private static void EnsurePowerShellSigningSucceeded(Collection<PSObject> results, string timestampServerUrl, bool enforceTimestamping, string enforceTimestampingError)
        {
            // Only the first object is examined; any further results are ignored here.
            PSObject result = results?.FirstOrDefault();
            if (result == null)
            {
                throw new InvalidOperationException("The file was not signed. Set-AuthenticodeSignature did not return a signature.");
            }

            // A missing Status property yields null, which never equals "Valid", so that case
            // throws as an invalid status.
            string status = result.Properties["Status"]?.Value?.ToString();
            // Compares against the name of the Valid member of the SignatureStatus enum, ignoring
            // case.
            if (!String.Equals(status, SignatureStatus.Valid.ToString(), StringComparison.OrdinalIgnoreCase))
            {
                string statusMessage = result.Properties["StatusMessage"]?.Value?.ToString();
                throw new InvalidOperationException($"The file was not signed. Set-AuthenticodeSignature returned status '{status}': {statusMessage}");
            }

            // When no timestamp URL is given, enforcement adds no check, so a signature without a
            // timestamp passes.
            if (!string.IsNullOrEmpty(timestampServerUrl) && enforceTimestamping)
            {
                var tsCertProperty = result.Properties["TimeStamperCertificate"]?.Value;
                if (tsCertProperty == null)
                {
                    throw new InvalidOperationException(enforceTimestampingError);
                }
            }

        }

        //Writes logs to stream and copies the logs from the PowerShell ErrorRecord
        private static void LogStreams(PowerShell psEngine)
        {
            // Dumps the information, warning and error streams in that order;
            // SignFileWithPowerShellCommand reaches this only after signing succeeded.
            LogInformation(psEngine);
            LogWarnings(psEngine);
            LogErrors(psEngine);
        }
        
        /// <summary>
        /// Writes each result object between banner lines and skips the banners when there are no
        /// results.
        /// </summary>
        private static void LogResult(Collection<PSObject> results)
        {
            try
            {
                if (results != null && results.Any())
                {
                    _log?.LogInformation("============================== Beginning of the result of the PowerShell command ==============================");
                    foreach (PSObject entry in results)
                    {
                        _log?.LogInformation($"{entry.ToString()}");
                    }
                    _log?.LogInformation("============================== End of the result of the PowerShell command ==============================");
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while copying the result of the PowerShell command.", e);
            }
        }

        /// <summary>
        /// Streams.Information is checked for null before use, and any exception while reading it
        /// is logged instead of thrown.
        /// </summary>
        private static void LogInformation(PowerShell psEngine)
        {
            try
            {
                if (psEngine.Streams.Information != null && psEngine.Streams.Information.Any())
                {
                    _log?.LogInformation("============================== Beginning of the information stream of the PowerShell command ==============================");
                    foreach (var entry in psEngine.Streams.Information)
                    {
                        _log?.LogInformation($"{entry.ToString()}");
                    }
                    _log?.LogInformation("============================== End of the information stream of the PowerShell command ==============================");
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while copying the information stream of the PowerShell command.", e);
            }
        }

        /// <summary>
        /// Warning records go to the information log level, framed by banner lines.
        /// </summary>
        private static void LogWarnings(PowerShell psEngine)
        {
            try
            {
                if (psEngine.Streams.Warning != null && psEngine.Streams.Warning.Any())
                {
                    _log?.LogInformation("============================== Beginning of the warning stream of the PowerShell command ==============================");
                    foreach (var entry in psEngine.Streams.Warning)
                    {
                        _log?.LogInformation($"{entry.ToString()}");
                    }
                    _log?.LogInformation("============================== End of the warning stream of the PowerShell command ==============================");
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while copying the warning stream of the PowerShell command.", e);
            }
        }

        /// <summary>
        /// Error records go to the information log level like the other streams, so entries on this
        /// path are not logged as errors.
        /// </summary>
        private static void LogErrors(PowerShell psEngine)
        {
            try
            {
                if (psEngine.Streams.Error != null && psEngine.Streams.Error.Any())
                {
                    _log?.LogInformation("============================== Beginning of the error stream of the PowerShell command ==============================");
                    foreach (var entry in psEngine.Streams.Error)
                    {
                        _log?.LogInformation($"{entry.ToString()}");
                    }
                    _log?.LogInformation("============================== End of the error stream of the PowerShell command ==============================");
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while copying the error stream of the PowerShell command.", e);
            }
        }
    }
}
