/*
 * Converts RSA public keys between RSA objects and DER or PEM encodings using Windows CryptoAPI
 * encode and decode calls. To export, ExportCspBlob turns the key into a native public key blob.
 * That blob is copied into unmanaged memory, and CryptEncodeObjectEx produces PKCS#1 DER from it;
 * the SubjectPublicKeyInfo path then wraps that DER in a second encoding. Imports run the same
 * steps in reverse: CryptDecodeObjectEx yields a blob that ImportCspBlob loads into the key. The
 * PEM methods only add or strip the header, footer and Base64, then pick a path by format. Only
 * RSACng and RSACryptoServiceProvider keys are handled; any other RSA type throws
 * ArgumentException.
 */
using AlroRex.Crypto;
using System;
using System.ComponentModel;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Runtime.InteropServices;

namespace AlroRex.Extensions
{
    /// <summary>
    /// Some RSA Extensions.
    /// </summary>
    public static class RSAExtensions
    {
        /// <summary>
        /// PEM markers for the PKCS#1 form; ImportFromPem requires the trimmed text to start and
        /// end with exactly these strings.
        /// </summary>
        private const string RsaPublickeyPemHeader = "-----BEGIN RSA PUBLIC KEY-----";
        private const string RsaPublickeyPemFooter = "-----END RSA PUBLIC KEY-----";
        /// <summary>
        /// PEM markers for the SubjectPublicKeyInfo form; ImportFromPem tests this pair before the
        /// PKCS#1 pair.
        /// </summary>
        private const string SubjectPublicKeyInfoPemHeader = "-----BEGIN PUBLIC KEY-----";
        private const string SubjectPublicKeyInfoPemFooter = "-----END PUBLIC KEY-----";

        /// <summary>
        /// Algorithm identifier written into exported key info; on import, a decoded identifier
        /// must equal this string exactly or the key is rejected.
        /// </summary>
        private const string RsaOid = "1.2.840.113549.1.1.1";

        /// <summary>
        /// Loads a native public key blob into an existing key object, dispatching on its concrete
        /// type; any other RSA subclass throws ArgumentException.
        /// </summary>
        private static void ImportCspBlob(RSA key, byte[] cspBlob)
        {
            switch (key)
            {
                case RSACng cngKey:
                    // For CNG, the blob is imported as a temporary CngKey and wrapped in a second
                    // RSACng only to read its public parameters back out.
                    var cng = CngKey.Import(
                        cspBlob,
                        new CngKeyBlobFormat("CAPIPUBLICBLOB"));
                    var parameters = new RSACng(cng).ExportParameters(
                        includePrivateParameters: false);
                    // The modulus and exponent are copied into the caller's key, so the caller's
                    // object is updated rather than replaced.
                    key.ImportParameters(parameters);
                    return;

                // The CSP provider can load the blob directly.
                case RSACryptoServiceProvider csp:
                    csp.ImportCspBlob(cspBlob);
                    return;

                default:
                    throw new ArgumentException("Unrecognized key type");
            }
        }

        /// <summary>
        /// Exports only the public part of the key as a native blob, and reports through
        /// cspBlobType the structure type CryptEncodeObjectEx must use to read those bytes; the
        /// blob and the type must stay paired.
        /// </summary>
        private static byte[] ExportCspBlob(RSA key, out uint cspBlobType)
        {
            switch (key)
            {
                case RSACng cngKey:
                    cspBlobType = UnsafeNativeMethods.CNG_RSA_PUBLIC_KEY_BLOB;
                    return cngKey.Key.Export(CngKeyBlobFormat.GenericPublicBlob);

                case RSACryptoServiceProvider csp:
                    cspBlobType = UnsafeNativeMethods.RSA_CSP_PUBLICKEYBLOB;
                    return csp.ExportCspBlob(includePrivateParameters: false);

                default:
                    throw new ArgumentException("Unrecognized key type");
            }
        }

        /// <summary>
        /// Exports the key as a DER encoded PUBLIC KEY formatted certificate info
        /// </summary>
        /// <exception cref="CryptographicException"></exception>
        public static byte[] ExportSubjectPublicKeyInfo(this RSA key)
        {
            // The first encoding pass turns the native blob into PKCS#1 DER, exactly as
            // ExportRSAPublicKey does; the second pass wraps that DER with the algorithm
            // identifier.
            var cspBlob = ExportCspBlob(key, out var blobType);
            // The encoder reads from a pointer, so the managed blob is copied into locally
            // allocated memory that is freed when the method exits.
            using var structPtr = LocalAllocHandle.Alloc(cspBlob.Length);
            Marshal.Copy(cspBlob, 0, structPtr.DangerousGetHandle(), cspBlob.Length);

            if (UnsafeNativeMethods.CryptEncodeObjectEx(
                certEncodingType: UnsafeNativeMethods.CRYPT_ASN_ENCODING | UnsafeNativeMethods.PKCS_7_ASN_ENCODING,
                structType: blobType,
                pvStructInfo: structPtr.DangerousGetHandle(),
                dwFlags: UnsafeNativeMethods.CRYPT_ENCODE_ALLOC_FLAG,
                pEncodePara: IntPtr.Zero,
                pvEncoded: out var derBlobPtr,
                pcbEncoded: out var derBlobSize))
            {
                using (derBlobPtr)
                {
                    // PublicKey points straight into the buffer from the first pass rather than
                    // copying it, so the second encode must run while derBlobPtr is still alive
                    // inside this using block.
                    var keyInfo = new UnsafeNativeMethods.CERT_PUBLIC_KEY_INFO
                    {
                        Algorithm = new UnsafeNativeMethods.CRYPT_ALGORITHM_IDENTIFIER
                        {
                            pszObjId = RsaOid
                        },
                        PublicKey = new UnsafeNativeMethods.CRYPT_BIT_BLOB
                        {
                            pbData = derBlobPtr.DangerousGetHandle(),
                            cbData = derBlobSize
                        }
                    };
                    // The struct is marshalled into native memory sized to its layout because the
                    // encoder takes pvStructInfo as a pointer.
                    using (var keyInfoPtr = LocalAllocHandle.Alloc(Marshal.SizeOf<UnsafeNativeMethods.CERT_PUBLIC_KEY_INFO>()))
                    {
                        Marshal.StructureToPtr(keyInfo, keyInfoPtr.DangerousGetHandle(), false);
                        if (UnsafeNativeMethods.CryptEncodeObjectEx(
                            certEncodingType: UnsafeNativeMethods.CRYPT_ASN_ENCODING | UnsafeNativeMethods.PKCS_7_ASN_ENCODING,
                            structType: UnsafeNativeMethods.X509_PUBLIC_KEY_INFO,
                            pvStructInfo: keyInfoPtr.DangerousGetHandle(),
                            dwFlags: UnsafeNativeMethods.CRYPT_ENCODE_ALLOC_FLAG,
                            pEncodePara: IntPtr.Zero,
                            pvEncoded: out var derPtr,
                            pcbEncoded: out derBlobSize))
                        {
                            using (derPtr)
                            {
                                // derBlobSize was overwritten by the second call, so it now gives
                                // the length of the outer encoding, not the inner PKCS#1 bytes.
                                var der = new byte[derBlobSize];
                                Marshal.Copy(derPtr.DangerousGetHandle(), der, 0, (int)derBlobSize);
                                return der;
                            }
                        }
                        else
                        {
                            // The parameterless Win32Exception picks up the last Win32 error code,
                            // which gives the native reason for the failure.
                            throw new CryptographicException("Failed to encode CERT_PUBLIC_KEY_INFO", new Win32Exception());
                        }
                    }
                }
            }
            else
            {
                throw new CryptographicException("Failed to encode CSP blob", new Win32Exception());
            }
        }

        /// <summary>
        /// Exports the key as a DER encoded PKCS#1 RSAPublicKey
        /// </summary>
        /// <exception cref="CryptographicException"></exception>
        public static byte[] ExportRSAPublicKey(this RSA key)
        {
            // A single encoding pass: the native blob and its type code go in, and PKCS#1 DER
            // comes out in a buffer allocated by the API.
            var cspBlob = ExportCspBlob(key, out var blobType);
            using var structPtr = LocalAllocHandle.Alloc(cspBlob.Length);
            Marshal.Copy(cspBlob, 0, structPtr.DangerousGetHandle(), cspBlob.Length);

            if (UnsafeNativeMethods.CryptEncodeObjectEx(
                certEncodingType: UnsafeNativeMethods.CRYPT_ASN_ENCODING | UnsafeNativeMethods.PKCS_7_ASN_ENCODING,
                structType: blobType,
                pvStructInfo: structPtr.DangerousGetHandle(),
                dwFlags: UnsafeNativeMethods.CRYPT_ENCODE_ALLOC_FLAG,
                pEncodePara: IntPtr.Zero,
                pvEncoded: out var derBlobPtr,
                pcbEncoded: out var derBlobSize))
            {
                using (derBlobPtr)
                {
                    // The native buffer is copied into a managed array before the using block
                    // releases it.
                    var der = new byte[derBlobSize];
                    Marshal.Copy(derBlobPtr.DangerousGetHandle(), der, 0, (int)derBlobSize);
                    return der;
                }
            }
            else
            {
                throw new CryptographicException("Failed to encode CSP blob", new Win32Exception());
            }
        }

        /// <summary>
        /// Imports DER encoded PKCS#1 RSAPublicKey
        /// </summary>
        /// <exception cref="CryptographicException"></exception>
        public static void ImportRSAPublicKey(this RSA key, byte[] derBlob, out int bytesRead)
        {
            // The DER bytes are copied into unmanaged memory because the decoder reads from a
            // pointer.
            using (var derBlobPtr = LocalAllocHandle.Alloc(derBlob.Length))
            {
                Marshal.Copy(derBlob, 0, derBlobPtr.DangerousGetHandle(), derBlob.Length);
                // Decoding with the RSA public key blob type turns PKCS#1 DER into the native blob
                // format that ImportCspBlob expects.
                if (UnsafeNativeMethods.CryptDecodeObjectEx(
                    certEncodingType: UnsafeNativeMethods.CRYPT_ASN_ENCODING | UnsafeNativeMethods.PKCS_7_ASN_ENCODING,
                    structType: UnsafeNativeMethods.RSA_CSP_PUBLICKEYBLOB,
                    pbEncoded: derBlobPtr.DangerousGetHandle(),
                    cbEncoded: (uint)derBlob.Length,
                    dwFlags: UnsafeNativeMethods.CRYPT_DECODE_ALLOC_FLAG,
                    pDecodePara: IntPtr.Zero,
                    pvStructInfo: out var cspBlobPtr,
                    pcbStructInfo: out var cspBlobSize))
                {
                    using (cspBlobPtr)
                    {
                        var cspBlob = new byte[cspBlobSize];
                        Marshal.Copy(cspBlobPtr.DangerousGetHandle(), cspBlob, 0, (int)cspBlobSize);
                        // bytesRead is always the full input length; it is not derived from where
                        // the DER structure ends.
                        bytesRead = derBlob.Length;
                        ImportCspBlob(key, cspBlob);
                    }
                }
                else
                {
                    throw new CryptographicException("Failed to decode DER blob", new Win32Exception());
                }
            }
        }

        /// <summary>
        /// Imports DER encoded PUBLIC KEY
        /// </summary>
        /// <exception cref="CryptographicException"></exception>
        public static void ImportSubjectPublicKeyInfo(this RSA key, byte[] certKeyInfoDer, out int bytesRead)
        {
            // Decoding runs in two stages: first the outer key info, then the PKCS#1 bytes it
            // holds.
            using (var derBlobPtr = LocalAllocHandle.Alloc(certKeyInfoDer.Length))
            {
                Marshal.Copy(certKeyInfoDer, 0, derBlobPtr.DangerousGetHandle(), certKeyInfoDer.Length);
                if (UnsafeNativeMethods.CryptDecodeObjectEx(
                    certEncodingType: UnsafeNativeMethods.CRYPT_ASN_ENCODING | UnsafeNativeMethods.PKCS_7_ASN_ENCODING,
                    structType: UnsafeNativeMethods.X509_PUBLIC_KEY_INFO,
                    pbEncoded: derBlobPtr.DangerousGetHandle(),
                    cbEncoded: (uint)certKeyInfoDer.Length,
                    dwFlags: UnsafeNativeMethods.CRYPT_DECODE_ALLOC_FLAG,
                    pDecodePara: IntPtr.Zero,
                    pvStructInfo: out var certKeyInfoPtr,
                    pcbStructInfo: out var certKeyInfoSize))
                {
                    using (certKeyInfoPtr)
                    {
                        // The decoded struct holds pointers into the API-allocated buffer, so its
                        // fields are valid only until certKeyInfoPtr is released.
                        var keyInfo = Marshal.PtrToStructure<UnsafeNativeMethods.CERT_PUBLIC_KEY_INFO>(
                            certKeyInfoPtr.DangerousGetHandle());
                        // The check runs before the inner decode, so keys of another algorithm
                        // fail with this message rather than a decode error.
                        if (keyInfo.Algorithm.pszObjId != RsaOid)
                        {
                            throw new CryptographicException("Not an RSA public key");
                        }
                        // The inner decode reads pbData and cbData in place from the first buffer,
                        // which is why it is nested inside that buffer's using block.
                        if (UnsafeNativeMethods.CryptDecodeObjectEx(
                            certEncodingType: UnsafeNativeMethods.CRYPT_ASN_ENCODING | UnsafeNativeMethods.PKCS_7_ASN_ENCODING,
                            structType: UnsafeNativeMethods.RSA_CSP_PUBLICKEYBLOB,
                            pbEncoded: keyInfo.PublicKey.pbData,
                            cbEncoded: keyInfo.PublicKey.cbData,
                            dwFlags: UnsafeNativeMethods.CRYPT_DECODE_ALLOC_FLAG,
                            pDecodePara: IntPtr.Zero,
                            pvStructInfo: out var cspBlobPtr,
                            pcbStructInfo: out var cspBlobSize))
                        {
                            using (cspBlobPtr)
                            {
                                var cspBlob = new byte[cspBlobSize];
                                Marshal.Copy(cspBlobPtr.DangerousGetHandle(), cspBlob, 0, (int)cspBlobSize);
                                // As in ImportRSAPublicKey, the whole input array counts as read.
                                bytesRead = certKeyInfoDer.Length;
                                ImportCspBlob(key, cspBlob);
                            }
                        }
                        else
                        {
                            throw new CryptographicException("Failed to decode RSA public key from CERT_PUBLIC_KEY_INFO", new Win32Exception());
                        }
                    }
                }
                else
                {
                    throw new CryptographicException("Failed to decode DER blob into CERT_PUBLIC_KEY_INFO", new Win32Exception());
                }
            }
        }

        /// <summary>
        /// Import RSA Public key from PEM. Both PKCS#1 RSAPublicKey PEM as well as X.509 SubjectPublicKeyInfo are supported.
        /// </summary>
        /// <param name="source">PEM string</param>
        /// <exception cref="FormatException"></exception>
        /// <exception cref="CryptographicException"></exception>
        public static void ImportFromPem(this RSA key, string source)
        {
            // Same as the overload below, but the detected format is discarded.
            ImportFromPem(key, source, out _);
        }

        /// <summary>
        /// Import RSA Public key from PEM. Both PKCS#1 RSAPublicKey PEM as well as X.509 SubjectPublicKeyInfo are supported.
        /// </summary>
        /// <param name="source">PEM string</param>
        /// <param name="format">PEM string format</param>
        /// <exception cref="FormatException"></exception>
        /// <exception cref="CryptographicException"></exception>
        public static void ImportFromPem(this RSA key, string source, out RsaPublicKeyFormat format)
        {
            // Trimming first lets leading or trailing whitespace and newlines around the markers
            // pass the header and footer checks.
            source = source.Trim();
            // For example, text starting with "-----BEGIN PUBLIC KEY-----" and ending with
            // "-----END PUBLIC KEY-----" selects SubjectPublicKeyInfo; a header from one pair with
            // the footer from the other matches neither and throws.
            if (source.StartsWith(SubjectPublicKeyInfoPemHeader) && source.EndsWith(SubjectPublicKeyInfoPemFooter))
            {
                format = RsaPublicKeyFormat.SubjectPublicKeyInfo;
            }
            else if (source.StartsWith(RsaPublickeyPemHeader) && source.EndsWith(RsaPublickeyPemFooter))
            {
                format = RsaPublicKeyFormat.RsaPublicKey;
            }
            else
            {
                throw new FormatException("Missing Public key header/footer");
            }
            // Lines are split on newline and each is trimmed, which also removes a trailing
            // carriage return. Any line starting with five dashes is dropped, and the remaining
            // lines are joined into one Base64 string. Text with the whole PEM on one line is
            // dropped entirely, leaving an empty array for the decoder. Invalid Base64 throws
            // FormatException.
            var raw = Convert.FromBase64String(string.Concat(source.Split('\n')
                .Select(s => s.Trim())
                .Where(line => !line.StartsWith("-----"))));

            // The format found from the markers, not the decoded bytes, decides which DER importer
            // runs.
            if (format == RsaPublicKeyFormat.RsaPublicKey)
            {
                ImportRSAPublicKey(key, raw, out _);
            }
            else
            {
                ImportSubjectPublicKeyInfo(key, raw, out _);
            }
        }

        /// <summary>
        /// Exports public RSA key in PEM
        /// </summary>
        /// <returns>PEM encoded RSA Key</returns>
        public static string ExportToPem(this RSA key, RsaPublicKeyFormat format)
        {
            // AppendLine uses the platform newline, so output ends with a newline. ImportFromPem
            // still accepts it, because it trims lines.
            var stb = new StringBuilder();
            if (format == RsaPublicKeyFormat.RsaPublicKey)
            {
                stb.AppendLine(RsaPublickeyPemHeader);
                // InsertLineBreaks breaks the Base64 body every 76 characters, so the markers stay
                // on their own lines.
                stb.AppendLine(Convert.ToBase64String(key.ExportRSAPublicKey(), Base64FormattingOptions.InsertLineBreaks));
                stb.AppendLine(RsaPublickeyPemFooter);
            }
            else if (format == RsaPublicKeyFormat.SubjectPublicKeyInfo)
            {
                stb.AppendLine(SubjectPublicKeyInfoPemHeader);
                stb.AppendLine(Convert.ToBase64String(key.ExportSubjectPublicKeyInfo(), Base64FormattingOptions.InsertLineBreaks));
                stb.AppendLine(SubjectPublicKeyInfoPemFooter);
            }
            else
            {
                // Formats other than the two known values throw, with the parameter name as the
                // message.
                throw new ArgumentException(nameof(format));
            }

            return stb.ToString();
        }
    }
}
