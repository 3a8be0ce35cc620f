using System;
using System.Runtime.InteropServices;

namespace AlroRex;

/// <summary>
/// Minimal P/Invoke wrapper around <c>WinVerifyTrust</c> (WINTRUST.DLL) used to verify the
/// authenticode signature of a file.
///
/// Calls WinVerifyTrust with:
///   - WINTRUST_ACTION_GENERIC_VERIFY_V2
///   - WTD_UI_NONE                       (no UI)
///   - WTD_REVOKE_NONE                   (no CRL/OCSP check)
///   - WTD_CHOICE_FILE                   (embedded Authenticode signature on the file)
///   - WTD_STATEACTION_VERIFY / _CLOSE   (matched pair, so the state handle is released)
///
/// Errors are surfaced as HRESULTs; the caller decides which ones indicate a hard failure
/// versus a transient environmental issue. See <see cref="IsHardSignatureFailure"/>.
/// </summary>
internal static class WinTrustNative
{
    private const uint WTD_UI_NONE = 0x00000002;
    private const uint WTD_REVOKE_NONE = 0x00000000;
    private const uint WTD_CHOICE_FILE = 0x00000001;
    private const uint WTD_STATEACTION_VERIFY = 0x00000001;
    private const uint WTD_STATEACTION_CLOSE = 0x00000002;

    /// <summary>
    /// Bytes of the file didn't hash-match its embedded signature (the signature exists but doesn't
    /// validate). Hard failure.
    /// </summary>
    internal const int TrustEBadDigest = unchecked((int)0x80096010);        // TRUST_E_BAD_DIGEST

    /// <summary>
    /// No signature is present on the file at all. Hard failure.
    /// </summary>
    internal const int TrustENoSignature = unchecked((int)0x800B0100);      // TRUST_E_NOSIGNATURE

    /// <summary>
    /// File is not a signable type (e.g. a text file, wrong extension). Hard failure.
    /// </summary>
    internal const int TrustESubjectFormUnknown = unchecked((int)0x800B0003); // TRUST_E_SUBJECT_FORM_UNKNOWN

    private static readonly Guid WinTrustActionGenericVerifyV2 = new("00AAC56B-CD44-11d0-8CC2-00C04FC295EE");

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct WinTrustFileInfo
    {
        public uint StructSize;

        [MarshalAs(UnmanagedType.LPWStr)]
        public string FilePath;

        public IntPtr File;
        public IntPtr KnownSubject;

        public WinTrustFileInfo(string filePath)
        {
            StructSize = (uint)Marshal.SizeOf(typeof(WinTrustFileInfo));
            FilePath = filePath;
            File = IntPtr.Zero;
            KnownSubject = IntPtr.Zero;
        }
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct WinTrustData
    {
        public uint StructSize;
        public IntPtr PolicyCallbackData;
        public IntPtr SipClientData;
        public uint UiChoice;
        public uint RevocationChecks;
        public uint UnionChoice;
        public IntPtr File;               // pointer to WinTrustFileInfo
        public uint StateAction;
        public IntPtr StateData;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string UrlReference;
        public uint ProvFlags;
        public uint UiContext;

        public WinTrustData(IntPtr fileInfoPointer)
        {
            StructSize = (uint)Marshal.SizeOf(typeof(WinTrustData));
            PolicyCallbackData = IntPtr.Zero;
            SipClientData = IntPtr.Zero;
            UiChoice = WTD_UI_NONE;
            RevocationChecks = WTD_REVOKE_NONE;
            UnionChoice = WTD_CHOICE_FILE;
            File = fileInfoPointer;
            StateAction = WTD_STATEACTION_VERIFY;
            StateData = IntPtr.Zero;
            UrlReference = null;
            ProvFlags = 0;
            UiContext = 0; // WTD_UICONTEXT_EXECUTE
        }
    }

    [DllImport("wintrust.dll", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
    private static extern int WinVerifyTrust(
        IntPtr hwnd,
        [In] ref Guid pgActionID,
        [In, Out] ref WinTrustData pWVTData);

    /// <summary>
    /// Calls WinVerifyTrust(WINTRUST_ACTION_GENERIC_VERIFY_V2) on the given file with the embedded
    /// Authenticode check. Returns the raw HRESULT — S_OK (0) means the signature is valid per the
    /// default Windows trust policy (which also performs the chain/roots check).
    /// </summary>
    internal static int VerifyEmbeddedSignature(string filePath)
    {
        var fileInfo = new WinTrustFileInfo(filePath);
        IntPtr fileInfoPtr = IntPtr.Zero;
        WinTrustData trustData = default;

        try
        {
            fileInfoPtr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinTrustFileInfo)));
            Marshal.StructureToPtr(fileInfo, fileInfoPtr, false);

            trustData = new WinTrustData(fileInfoPtr);

            var actionId = WinTrustActionGenericVerifyV2;
            return WinVerifyTrust(IntPtr.Zero, ref actionId, ref trustData);
        }
        finally
        {
            // Always release state handle, otherwise the WinTrust provider leaks the state object.
            if (trustData.StateData != IntPtr.Zero)
            {
                trustData.StateAction = WTD_STATEACTION_CLOSE;
                var actionId = WinTrustActionGenericVerifyV2;
                WinVerifyTrust(IntPtr.Zero, ref actionId, ref trustData);
            }

            if (fileInfoPtr != IntPtr.Zero)
            {
                Marshal.DestroyStructure(fileInfoPtr, typeof(WinTrustFileInfo));
                Marshal.FreeHGlobal(fileInfoPtr);
            }
        }
    }

    /// <summary>
    /// True when the HRESULT indicates a definite signature problem (hash mismatch, no signature,
    /// or an unknown file format).
    /// </summary>
    internal static bool IsHardSignatureFailure(int status)
    {
        return status == TrustEBadDigest
               || status == TrustENoSignature
               || status == TrustESubjectFormUnknown;
    }
}
