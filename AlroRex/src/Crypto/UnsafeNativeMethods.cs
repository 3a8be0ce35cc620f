using System;
using System.Runtime.InteropServices;

namespace AlroRex.Crypto
{
    /// <summary>
    /// The crypt32.dll encoders and decoders that RSAExtensions uses to convert RSA public keys
    /// between key blobs and DER (PKCS#1 RSAPublicKey, SubjectPublicKeyInfo).
    /// </summary>
    internal static class UnsafeNativeMethods
    {
        internal const uint CRYPT_ASN_ENCODING = 0x00000001;
        internal const uint PKCS_7_ASN_ENCODING = 0x00010000;
        internal const uint CRYPT_ENCODE_ALLOC_FLAG = 0x8000;
        internal const uint CRYPT_DECODE_ALLOC_FLAG = 0x8000;

        // Predefined lpszStructType values (small integers passed in place of a string pointer).
        internal const uint X509_PUBLIC_KEY_INFO = 8;
        internal const uint RSA_CSP_PUBLICKEYBLOB = 19;
        internal const uint CNG_RSA_PUBLIC_KEY_BLOB = 72;

        [StructLayout(LayoutKind.Sequential)]
        internal struct CRYPTOAPI_BLOB
        {
            public uint cbData;
            public IntPtr pbData;
        }

        [StructLayout(LayoutKind.Sequential)]
        internal struct CRYPT_ALGORITHM_IDENTIFIER
        {
            [MarshalAs(UnmanagedType.LPStr)]
            public string pszObjId;
            public CRYPTOAPI_BLOB Parameters;
        }

        [StructLayout(LayoutKind.Sequential)]
        internal struct CRYPT_BIT_BLOB
        {
            public uint cbData;
            public IntPtr pbData;
            public uint cUnusedBits;
        }

        [StructLayout(LayoutKind.Sequential)]
        internal struct CERT_PUBLIC_KEY_INFO
        {
            public CRYPT_ALGORITHM_IDENTIFIER Algorithm;
            public CRYPT_BIT_BLOB PublicKey;
        }

        internal static bool CryptEncodeObjectEx(uint certEncodingType, uint structType, IntPtr pvStructInfo, uint dwFlags,
            IntPtr pEncodePara, out LocalAllocHandle pvEncoded, out uint pcbEncoded) =>
            NativeCryptEncodeObjectEx(certEncodingType, new IntPtr(structType), pvStructInfo, dwFlags, pEncodePara, out pvEncoded, out pcbEncoded);

        internal static bool CryptDecodeObjectEx(uint certEncodingType, uint structType, IntPtr pbEncoded, uint cbEncoded, uint dwFlags,
            IntPtr pDecodePara, out LocalAllocHandle pvStructInfo, out uint pcbStructInfo) =>
            NativeCryptDecodeObjectEx(certEncodingType, new IntPtr(structType), pbEncoded, cbEncoded, dwFlags, pDecodePara, out pvStructInfo, out pcbStructInfo);

        [DllImport("crypt32.dll", EntryPoint = "CryptEncodeObjectEx", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool NativeCryptEncodeObjectEx(uint dwCertEncodingType, IntPtr lpszStructType, IntPtr pvStructInfo,
            uint dwFlags, IntPtr pEncodePara, out LocalAllocHandle pvEncoded, out uint pcbEncoded);

        [DllImport("crypt32.dll", EntryPoint = "CryptDecodeObjectEx", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool NativeCryptDecodeObjectEx(uint dwCertEncodingType, IntPtr lpszStructType, IntPtr pbEncoded,
            uint cbEncoded, uint dwFlags, IntPtr pDecodePara, out LocalAllocHandle pvStructInfo, out uint pcbStructInfo);
    }

    /// <summary>
    /// Memory from LocalAlloc (also what crypt32 returns for the *_ALLOC_FLAG calls), freed with LocalFree.
    /// </summary>
    internal sealed class LocalAllocHandle : SafeHandle
    {
        private LocalAllocHandle() : base(IntPtr.Zero, ownsHandle: true)
        {
        }

        public override bool IsInvalid => handle == IntPtr.Zero;

        internal static LocalAllocHandle Alloc(int size)
        {
            var result = new LocalAllocHandle();
            result.SetHandle(Marshal.AllocHGlobal(size));
            return result;
        }

        // On Windows FreeHGlobal is LocalFree.
        protected override bool ReleaseHandle()
        {
            Marshal.FreeHGlobal(handle);
            return true;
        }
    }
}
