/*
 * Checks whether a file carries an embedded signature with a timestamp, and whether a timestamp
 * server address is usable. HasTimestamp takes the encoded signature out of the file through the
 * WinCrypt calls in GetEmbeddedSignature. SignedCmsHasTimestamp then decodes that signature and
 * looks for a timestamp attribute on any signer.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;

namespace AlroRex.Crypto
{
    public static class CabTimestampVerifier
    {
        private const string Rfc3161TimestampOid = "1.3.6.1.4.1.311.3.3.1";
        private const string CounterSignatureOid = "1.2.840.113549.1.9.6";

        private const int CertQueryObjectFile = 1;
        private const int CertQueryContentFlagPkcs7SignedEmbed = 1024;
        private const int CertQueryFormatFlagAll = 14;
        private const int CmsgEncodedMessage = 29;

        /// <summary>
        /// Accepts only absolute http or https addresses that have a host, after trimming
        /// surrounding spaces. A relative path or an ftp scheme fails, and so does a null or blank
        /// string.
        /// </summary>
        public static bool IsValidTimestampUrl(string url)
        {
            if (string.IsNullOrWhiteSpace(url))
                return false;

            return Uri.TryCreate(url.Trim(), UriKind.Absolute, out var result)
                   && (result.Scheme == Uri.UriSchemeHttp || result.Scheme == Uri.UriSchemeHttps)
                   && !string.IsNullOrEmpty(result.Host);
        }

        /// <summary>
        /// A missing file throws. An unsigned file, or one the query cannot read, yields false
        /// rather than an exception.
        /// </summary>
        public static bool HasTimestamp(string filePath)
        {
            if (!File.Exists(filePath))
                throw new FileNotFoundException("Cannot verify the timestamp of a file that does not exist.", filePath);

            var signatureBlob = GetEmbeddedSignature(filePath);
            return signatureBlob != null && SignedCmsHasTimestamp(signatureBlob);
        }

        /// <summary>
        /// A blob that fails to decode counts as having no timestamp. Only the presence of either
        /// attribute is checked, not its contents, and the first match on any signer returns true.
        /// </summary>
        internal static bool SignedCmsHasTimestamp(byte[] encodedMessage)
        {
            var signedCms = new SignedCms();

            try
            {
                signedCms.Decode(encodedMessage);
            }
            catch (CryptographicException)
            {
                return false;
            }

            foreach (SignerInfo signerInfo in signedCms.SignerInfos)
            {
                foreach (CryptographicAttributeObject unsignedAttribute in signerInfo.UnsignedAttributes)
                {
                    var attributeOid = unsignedAttribute.Oid?.Value;
                    if (attributeOid == Rfc3161TimestampOid ||
                        attributeOid == CounterSignatureOid)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns null when the file has no embedded signature or when either read of the message
        /// fails.
        /// </summary>
        private static byte[] GetEmbeddedSignature(string filePath)
        {
            IntPtr pathPtr = Marshal.StringToHGlobalUni(filePath);
            IntPtr certStore = IntPtr.Zero;
            IntPtr cryptMsg = IntPtr.Zero;

            try
            {
                if (!WinCrypt.CryptQueryObject(
                        CertQueryObjectFile,
                        pathPtr,
                        CertQueryContentFlagPkcs7SignedEmbed,
                        CertQueryFormatFlagAll,
                        0,
                        out _,
                        out _,
                        out _,
                        out certStore,
                        out cryptMsg,
                        out _))
                {
                    return null;
                }

                // The first read passes no buffer so it only reports the size. The second read
                // fills a buffer of exactly that size.
                int signatureSize = 0;
                if (!WinCrypt.CryptMsgGetParam(cryptMsg, CmsgEncodedMessage, 0, IntPtr.Zero, ref signatureSize) ||
                    signatureSize <= 0)
                {
                    return null;
                }

                var signatureBuffer = new byte[signatureSize];
                return WinCrypt.CryptMsgGetParam(cryptMsg, CmsgEncodedMessage, 0, signatureBuffer, ref signatureSize)
                    ? signatureBuffer
                    : null;
            }
            finally
            {
                // Each handle is closed only when it was set, since a failed query may leave it
                // zero. The path buffer is freed on every exit.
                if (cryptMsg != IntPtr.Zero)
                    WinCrypt.CryptMsgClose(cryptMsg);

                if (certStore != IntPtr.Zero)
                    WinCrypt.CertCloseStore(certStore, 0);

                Marshal.FreeHGlobal(pathPtr);
            }
        }
    }
}
