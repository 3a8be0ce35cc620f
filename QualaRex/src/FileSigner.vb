' Signs files with Authenticode in one of two ways: through the native cryptui signing call run
' without UI, or by building and running a PowerShell script around Set-AuthenticodeSignature. The
' native path builds a sign-info structure and an extended-info structure in unmanaged memory and
' passes a pointer to CryptUIWizDigitalSign. It then destroys and frees both structures and turns
' a failed call's last Win32 error into either a normal return or an exception. The PowerShell
' path collects named script lines, escapes every interpolated value for single-quoted literals,
' runs them as one script and copies the result and streams to the logger. Failures that recorded
' PowerShell errors become an AuthenticodeSignatureException, and the help link is chosen by
' comparing the message with the timestamp error text.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Management.Automation
Imports System.Collections.ObjectModel
Imports CylaTra
Imports VellaRix

''' <summary>
''' Every member is Shared and the class keeps no fields, so each signing call is independent of the
''' others.
''' </summary>
Public Class FileSigner

    ''' <summary>
    ''' Default has the same value as AddFullCertificateChainExceptRoot, so both map to the
    ''' add-chain-without-root flag in GetCertChoiceFromSigningOption.
    ''' </summary>
    Public Enum SigningOption

        ''' <summary>
        ''' Include in the signature chain the cert that links up to the signing certificate
        ''' </summary>
        AddOnlyCertificate = 0

        ''' <summary>
        ''' Include the entire certificate chain in the signature
        ''' </summary>
        AddFullCertificateChain = 1

        ''' <summary>
        ''' Include the certificate chain in the signature, minus the root
        ''' </summary>
        AddFullCertificateChainExceptRoot = 2

        ''' <summary>
        ''' By default, include the entire certificate chain, without the root
        ''' </summary>
        [Default] = 2
    End Enum

#Region "COM API structures and enums"

    ' https://msdn.microsoft.com/en-us/library/windows/desktop/aa381454%28v=vs.85%29.aspx
    Private Structure CRYPTUI_WIZ_DIGITAL_SIGN_INFO
        ''' <summary>
        ''' Field order mirrors the native structure, because Structure types marshal sequentially
        ''' by default, so reordering or inserting a field shifts what the native call reads. dwSize
        ''' carries the marshaled size.
        ''' </summary>
        Friend dwSize As UInteger
        Friend dwSubjectChoice As UInteger

        <MarshalAs(UnmanagedType.LPWStr)>
        Friend pwszFileName As String
        Friend dwSigningCertChoice As UInteger
        ''' <summary>
        ''' Borrowed native certificate context, set from X509Certificate2.Handle in
        ''' InitSignInfoStruct.
        ''' </summary>
        Friend pSigningCertContext As IntPtr

        <MarshalAs(UnmanagedType.LPWStr)>
        Friend pwszTimestampURL As String
        Friend dwAdditionalCertChoice As UInteger
        ''' <summary>
        ''' Points to a separately allocated extended-info block, which SignFileWithNativeMethod
        ''' destroys and frees after the call.
        ''' </summary>
        Friend pSignExtInfo As IntPtr
    End Structure

    <Flags>
    Private Enum SignInfoSubjectChoice
        CRYPTUI_WIZ_DIGITAL_SIGN_SUBJECT_FILE = &H1
    End Enum

    <Flags>
    Private Enum SignInfoCertChoice
        CRYPTUI_WIZ_DIGITAL_SIGN_CERT = &H1
    End Enum

    <Flags>
    Private Enum SignInfoAdditionalCertChoice
        ''' <summary>
        ''' Zero, meaning neither flag, adds only the signing certificate; see
        ''' GetCertChoiceFromSigningOption.
        ''' </summary>
        CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN = &H1
        CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN_NO_ROOT = &H2
    End Enum

    ' https://msdn.microsoft.com/en-us/library/windows/desktop/hh448628(v=vs.85).aspx
    Private Structure CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO
        ''' <summary>
        ''' Laid out by the same sequential rule; InitSignInfoExtendedStruct leaves the NotUsed
        ''' members at zero.
        ''' </summary>
        Friend dwSize As UInteger
        Friend dwAttrFlagsNotUsed As UInteger

        <MarshalAs(UnmanagedType.LPWStr)>
        Friend pwszDescription As String

        <MarshalAs(UnmanagedType.LPWStr)>
        Friend pwszMoreInfoLocation As String

        ''' <summary>
        ''' Unlike the wide strings around it, the hash algorithm is an ANSI string, so it is
        ''' marshaled as LPStr.
        ''' </summary>
        <MarshalAs(UnmanagedType.LPStr)>
        Friend pszHashAlg As String
        Friend pwszSigningCertDisplayStringNotUsed As IntPtr
        Friend hAdditionalCertStoreNotUsed As IntPtr
        Friend psAuthenticatedNotUsed As IntPtr
        Friend psUnauthenticatedNotUsed As IntPtr
    End Structure

    <Flags>
    Private Enum CryptUIFlags
        ''' <summary>
        ''' Passed to CryptUIWizDigitalSign so that signing runs without showing a wizard.
        ''' </summary>
        CRYPTUI_WIZ_NO_UI = &H1
    End Enum

    Private Structure CRYPT_ATTR_BLOB
        Public cbData As UInt32
        Public pbData As IntPtr

    End Structure

    <StructLayout(LayoutKind.Explicit)>
    Private Structure CRYPT_OID_INFO_UNION

        <FieldOffset(0)>
        Public dwValue As UInt32
        <FieldOffset(0)>
        Public Algid As UInt32
        <FieldOffset(0)>
        Public dwLength As UInt32
    End Structure
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CRYPT_OID_INFO
        Public cbSize As UInt32
        <MarshalAs(UnmanagedType.LPStr)>
        Public pszOID As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pwszName As String
        Public dwGroupId As UInt32
        Public Union1 As CRYPT_OID_INFO_UNION
        Public ExtraInfo As CRYPT_ATTR_BLOB

    End Structure

#End Region

    ''' <summary>
    ''' Object identifier string placed in the extended info's pszHashAlg field.
    ''' </summary>
    Private Const HASH_ALGO As String = "2.16.840.1.101.3.4.2.1"

    ''' <summary>
    ''' SetLastError lets GetLastWin32Error read the failure code after a False return; the NotUsed
    ''' pointer parameters receive IntPtr.Zero.
    ''' </summary>
    <DllImport("cryptUI.dll", SetLastError:=True, CharSet:=CharSet.Unicode, EntryPoint:="CryptUIWizDigitalSign")>
    Private Shared Function CryptUIWizDigitalSign(
            dwFlags As UInteger,
            hwndParentNotUsed As IntPtr,
            pwszWizardTitleNotUsed As IntPtr,
            pDigitalSignInfo As IntPtr,
            ppSignContextNotUsed As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("crypt32.dll", EntryPoint:="CryptFindOIDInfo")>
    Private Shared Function CryptFindOIDInfo(dwKeyType As UInt32, pvKey As IntPtr, dwGroupId As UInt32) As IntPtr

    End Function

    ''' <summary>
    ''' Signs a file using the native COM API at cryptui.dll
    ''' </summary>
    ''' <param name="signingOpt">Signing option</param>
    ''' <param name="fileName">File to sign</param>
    ''' <param name="certificate">The certificate to sign the file with</param>
    ''' <param name="timeStampServerUrl">The URL of a Time Stamp Authority Server</param>
    ''' <param name="enforceTimestamping">Whether to enforce timestamping</param>
    Public Shared Sub SignFileWithNativeMethod(signingOpt As SigningOption, fileName As String, certificate As X509Certificate2, timeStampServerUrl As String, enforceTimestamping As Boolean)
        ' Declared outside the Try so the Finally block can destroy and free it.
        Dim signInfoPtr As IntPtr = IntPtr.Zero
        Try
            Dim tsaUrl As String = Nothing
            ' An empty URL stays Nothing, which marshals as a null pointer, so no timestamp is
            ' requested.
            If Not String.IsNullOrEmpty(timeStampServerUrl) Then
                tsaUrl = timeStampServerUrl
            End If

            Dim signinfo As CRYPTUI_WIZ_DIGITAL_SIGN_INFO = InitSignInfoStruct(fileName, certificate, tsaUrl, signingOpt)
            ' StructureToPtr copies the fields into unmanaged memory and allocates native copies
            ' of the strings; fDeleteOld is False because the new block holds nothing to free.
            signInfoPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(signinfo))
            Marshal.StructureToPtr(signinfo, signInfoPtr, fDeleteOld:=False)

            Dim result As Boolean = CryptUIWizDigitalSign(CUInt(CryptUIFlags.CRYPTUI_WIZ_NO_UI), IntPtr.Zero,
                                                             IntPtr.Zero, signInfoPtr, IntPtr.Zero)
            ' InitSignInfoStruct allocates the extended block and this method owns it:
            ' DestroyStructure releases its marshaled strings before the block itself is freed.
            If signinfo.pSignExtInfo <> IntPtr.Zero Then
                Marshal.DestroyStructure(signinfo.pSignExtInfo, GetType(CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO))
                Marshal.FreeCoTaskMem(signinfo.pSignExtInfo)
            End If

            If result = False Then
                ' Read right after the call so that no later interop call overwrites the thread's
                ' last error.
                Dim lastError As UInt32 = GetLastWin32Error()
                ' These codes make the method return normally, and the third is tolerated only
                ' when enforceTimestamping is False. Any other code is thrown in decimal, because
                ' the UInt32 is interpolated directly; &H80070005 would appear as Error
                ' 2147942405.
                If lastError = &H80004005UI OrElse
                   lastError = &H80070001UI OrElse
                   (enforceTimestamping = False AndAlso lastError = &H80072EE7UI) Then
                    Return
                Else
                    Throw New Exception($"Error {lastError}")
                End If
            End If
        Finally
            ' Frees the file-name and timestamp-URL strings that StructureToPtr allocated, then
            ' the block itself. This runs on success, early return and throw alike.
            Marshal.DestroyStructure(signInfoPtr, GetType(CRYPTUI_WIZ_DIGITAL_SIGN_INFO))
            Marshal.FreeCoTaskMem(signInfoPtr)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the main structure and, as a side effect, allocates the extended-info block in
    ''' unmanaged memory; the caller owns that pointer and must destroy and free it.
    ''' </summary>
    Private Shared Function InitSignInfoStruct(fileName As String, signingCert As X509Certificate2, timeStampServerUrl As String, signingOpt As SigningOption) As CRYPTUI_WIZ_DIGITAL_SIGN_INFO
        Dim signinfo As New CRYPTUI_WIZ_DIGITAL_SIGN_INFO
        signinfo.dwSize = CUInt(Marshal.SizeOf(signinfo))
        signinfo.dwSubjectChoice = CUInt(SignInfoSubjectChoice.CRYPTUI_WIZ_DIGITAL_SIGN_SUBJECT_FILE)
        signinfo.pwszFileName = fileName
        signinfo.dwSigningCertChoice = CUInt(SignInfoCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_CERT)
        ' No copy of the context is made, so the certificate must stay alive and undisposed until
        ' the native call returns.
        signinfo.pSigningCertContext = signingCert.Handle
        signinfo.pwszTimestampURL = timeStampServerUrl
        signinfo.dwAdditionalCertChoice = GetCertChoiceFromSigningOption(signingOpt)
        Dim signExtendedInfoStruct As CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO = InitSignInfoExtendedStruct()
        Dim ptrSignExtendedInfo As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(signExtendedInfoStruct))
        Marshal.StructureToPtr(signExtendedInfoStruct, ptrSignExtendedInfo, fDeleteOld:=False)
        signinfo.pSignExtInfo = ptrSignExtendedInfo
        Return signinfo
    End Function

    ''' <summary>
    ''' Maps the public option to the native additional-certificate flag, where AddOnlyCertificate
    ''' yields 0. A value outside the enum, such as CType(5, SigningOption), falls to Case Else and
    ''' gets the no-root flag, the same as Default.
    ''' </summary>
    Private Shared Function GetCertChoiceFromSigningOption(signingOpt As SigningOption) As UInt32

        Dim certChoice As UInt32 = 0UI
        Select Case signingOpt
            Case SigningOption.AddOnlyCertificate
                certChoice = 0UI
            Case SigningOption.AddFullCertificateChain
                certChoice = CUInt(SignInfoAdditionalCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN)
            Case SigningOption.AddFullCertificateChainExceptRoot
                certChoice = CUInt(SignInfoAdditionalCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN_NO_ROOT)
            Case Else
                certChoice = CUInt(SignInfoAdditionalCertChoice.CRYPTUI_WIZ_DIGITAL_SIGN_ADD_CHAIN_NO_ROOT)
        End Select
        Return certChoice
    End Function

    ''' <summary>
    ''' Fills every field explicitly; the description and more-info location are empty strings, not
    ''' null pointers.
    ''' </summary>
    Private Shared Function InitSignInfoExtendedStruct() As CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO
        Dim signInfoExtended As New CRYPTUI_WIZ_DIGITAL_SIGN_EXTENDED_INFO
        signInfoExtended.dwSize = CUInt(Marshal.SizeOf(signInfoExtended))
        signInfoExtended.dwAttrFlagsNotUsed = 0UI
        signInfoExtended.pwszDescription = String.Empty
        signInfoExtended.pwszMoreInfoLocation = String.Empty
        signInfoExtended.pszHashAlg = Nothing
        signInfoExtended.pwszSigningCertDisplayStringNotUsed = IntPtr.Zero
        signInfoExtended.hAdditionalCertStoreNotUsed = IntPtr.Zero
        signInfoExtended.psAuthenticatedNotUsed = IntPtr.Zero
        signInfoExtended.psUnauthenticatedNotUsed = IntPtr.Zero
        signInfoExtended.pszHashAlg = HASH_ALGO
        Return signInfoExtended
    End Function

    ''' <summary>
    ''' Reinterprets the signed code from Marshal.GetLastWin32Error as an unsigned DWORD so it can
    ''' be compared with the UI-suffixed hex literals.
    ''' </summary>
    Private Shared Function GetLastWin32Error() As UInteger
        Dim lastErrorCode As Integer = Marshal.GetLastWin32Error()
        Return GetDWORDFromInt(lastErrorCode)
    End Function

    ''' <summary>
    ''' Round-tripping the bytes keeps the bit pattern rather than the numeric value: -2147467259
    ''' becomes 2147500037, which is &amp;H80004005. The bytes are written and read back in the same
    ''' machine order, so endianness does not matter.
    ''' </summary>
    Private Shared Function GetDWORDFromInt(n As Integer) As UInteger
        Return BitConverter.ToUInt32(BitConverter.GetBytes(n), 0)
    End Function

    ''' <summary>
    ''' Doubles every quote character that ends a single-quoted PowerShell string
    ''' </summary>
    Private Shared Function EscapePowerShellSingleQuoted(value As String) As String
        ' Nothing is returned unchanged; interpolating it into the script yields an empty string.
        If value Is Nothing Then Return value
        Dim sb As New StringBuilder(value.Length)
        For Each ch As Char In value
            sb.Append(ch)
            ' PowerShell treats the typographic single quotes U+2018 to U+201B as string
            ' delimiters, just like the ASCII apostrophe, and doubling any of them makes it
            ' literal. For example, it's becomes it''s.
            If ch = "'"c OrElse ch = ChrW(8216) OrElse ch = ChrW(8217) OrElse ch = ChrW(8218) OrElse ch = ChrW(8219) Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Signs a file using integrated PowerShell
    ''' </summary>
    ''' <param name="filePath">The absolute path the file to sign</param>
    ''' <param name="timestampServerUrl">The URL of a Time Stamp Authority Server</param>
    ''' <param name="certificate">The certificate to sign the file with</param>
    ''' <param name="thumbprint">The thumbprint of the certificate to sign the file with</param>
    ''' <param name="storeName">The store which contains the certificate to sign the file with</param>
    ''' <param name="enforceTimestamping">Whether to enforce timestamping</param>
    Public Shared Sub SignFileWithPowerShellCommand(filePath As String, timestampServerUrl As String, certificate As X509Certificate2, thumbprint As String, storeName As String, enforceTimestamping As Boolean)
        ' A new PowerShell instance is created for each call.
        Dim psEngine As PowerShell = PowerShell.Create()

        ' Keys only label each line for the debug log, and Add throws on a duplicate key. The
        ' values are later joined in the dictionary's enumeration order to form the script.
        Dim script As New Dictionary(Of String, String)
        ' With no URL the fragment is empty, so the cmdlet gets no -TimestampServer parameter; the
        ' leading space separates it from the file path argument.
        Dim tsServer As String = If(String.IsNullOrEmpty(timestampServerUrl), "", $" -TimestampServer '{EscapePowerShellSingleQuoted(timestampServerUrl)}'")
        ' Stop turns non-terminating errors into terminating ones, so Invoke throws and the Catch
        ' block runs.
        script.Add("Set-ErrorActionPreference", "$ErrorActionPreference = 'Stop'")

        ' Searches only the LocalMachine stores: a storeName of My yields Cert:\LocalMachine\My.
        ' Doubled braces are literal braces in the VB interpolated string, which produces the
        ' Where-Object script block.
        script.Add("Get-CertCommand", $"$cert=Get-ChildItem -LiteralPath 'Cert:\LocalMachine\{EscapePowerShellSingleQuoted(storeName)}'|Where-Object {{$_.Thumbprint -eq '{EscapePowerShellSingleQuoted(thumbprint)}'}}")

        ' The $(...) subexpression throws unless exactly one certificate matched, so zero or
        ' several matches stop the script before any signing. The returned signature object is
        ' kept in $signing for the enforcement check.
        script.Add("SignCommand", $"$signing=Set-AuthenticodeSignature -FilePath '{EscapePowerShellSingleQuoted(filePath)}'{tsServer} -HashAlgorithm SHA256 -Certificate $(if($null -eq $cert -or $cert.Count -ne 1) {{throw 'Unable to find the code signing certificate with thumbprint: {EscapePowerShellSingleQuoted(thumbprint)} in store: {EscapePowerShellSingleQuoted(storeName)}.'}} Else {{$cert[0]}});")

        ' The script throws this text and the Catch block compares against it to pick the help
        ' link, so both uses must match. It contains no single quote, so it can sit unescaped
        ' inside the quoted throw.
        Dim timeStampMissingError As String = "Signing is enforced but the TimeStamperCertificate is null.  Please check the configured timestamp server and try again."

        ' The enforcement line is added only when a server was given and enforcement is on;
        ' otherwise a signature without a timestamp is accepted.
        If Not String.IsNullOrEmpty(timestampServerUrl) Then
            If enforceTimestamping Then
                script.Add("CertEnforceCommand", $"if($null -eq $signing.TimeStamperCertificate){{throw '{timeStampMissingError}'}}")
            End If
        End If

        ' Each line is logged at Debug before running; the logged text includes the file path,
        ' store name and thumbprint.
        For Each c In script
            Logger.Write($"PowerShell {c.Key}: {c.Value}", Logger.Severity.Debug)
        Next

        ' vbNewLine separates the statements, so each dictionary value runs as its own script
        ' line.
        psEngine.Commands.AddScript(String.Join(vbNewLine, (From val In script Select val.Value).ToList()))

        Try
            ' Output and streams are copied only when Invoke returns normally; on a throw, control
            ' goes straight to the Catch block.
            LogResult(psEngine.Invoke)
            LogStreams(psEngine)
            Logger.Write("PowerShell successfully signed the file.", Logger.Severity.Information)
        Catch ex As Exception
            ' Only an invocation that recorded errors is logged and rethrown.
            If psEngine.HadErrors Then

                Dim msgPart As String = "while signing the file"
                Dim err As Exception = Nothing

                ' The invocation's failure reason is preferred, then the first error record's
                ' exception; when neither exists, only the fallback text is logged.
                If psEngine.InvocationStateInfo.Reason IsNot Nothing Then
                    err = psEngine.InvocationStateInfo.Reason
                ElseIf psEngine.Streams.[Error].Any() Then
                    err = psEngine.Streams.[Error](0).Exception
                Else
                    msgPart += ", but there is no error message to display."
                End If

                If err IsNot Nothing Then
                    ' A case-insensitive match with the enforcement message selects the
                    ' timestamp-failure help link; any other error gets the certificate help link.
                    If err.Message.Equals(timeStampMissingError, StringComparison.OrdinalIgnoreCase) Then
                        Logger.WriteException(msgPart, err, Logger.Severity.Errors, "https://docs.vendor.example/ui-doc-timestamp-failure", False)
                    Else
                        Logger.WriteException(msgPart, err, Logger.Severity.Errors, "https://docs.vendor.example/ui-doc-certificate-not-suitable-for-code-signing", False)
                    End If

                    ' Appending the message makes the thrown exception carry the error text
                    ' without needing the log.
                    msgPart += $": {err.Message}"
                Else
                    Logger.Write($"An error occurred {msgPart}", Logger.Severity.Errors)
                End If

                ' ALWAYS throw an error: the file is not signed. A timestamp failure fails the
                ' script only when timestamping is enforced.
                Throw New AuthenticodeSignatureException(msgPart)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The call order fixes the log order: information first, then warnings, then errors.
    ''' </summary>
    Private Shared Sub LogStreams(psEngine As PowerShell)
        LogInformation(psEngine)
        LogWarnings(psEngine)
        LogErrors(psEngine)
    End Sub

    ''' <summary>
    ''' Writes each result as text between banner lines and nothing for an empty collection. A
    ''' failure while logging is caught and logged, so it cannot fail a signing that already
    ''' succeeded.
    ''' </summary>
    Private Shared Sub LogResult(results As Collection(Of PSObject))
        Try
            If results.Any Then
                Logger.Write("============================== Beginning of the result of the PowerShell command ==============================", Logger.Severity.Information)
                For Each result In results
                    Logger.Write(result.ToString, Logger.Severity.Information)
                Next
                Logger.Write("============================== End of the result of the PowerShell command ==============================", Logger.Severity.Information)
            End If
        Catch ex As Exception
            Logger.WriteException("while copying the result of the PowerShell command.", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Same banner-and-catch pattern as LogResult, applied to the information stream.
    ''' </summary>
    Private Shared Sub LogInformation(psEngine As PowerShell)
        Try
            If psEngine.Streams.Information.Any Then
                Logger.Write("============================== Beginning of the information stream of the PowerShell command ==============================", Logger.Severity.Information)
                For Each infoRecord In psEngine.Streams.Information
                    Logger.Write(infoRecord.ToString, Logger.Severity.Information)
                Next
                Logger.Write("============================== End of the information stream of the PowerShell command ==============================", Logger.Severity.Information)
            End If
        Catch ex As Exception
            Logger.WriteException("while copying the information stream of the PowerShell command.", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Warning records are written at Information severity between their own banners.
    ''' </summary>
    Private Shared Sub LogWarnings(psEngine As PowerShell)
        Try
            If psEngine.Streams.Warning.Any Then
                Logger.Write("============================== Beginning of the warning stream of the PowerShell command ==============================", Logger.Severity.Information)
                For Each warningRecord In psEngine.Streams.Warning
                    Logger.Write(warningRecord.ToString, Logger.Severity.Information)
                Next
                Logger.Write("============================== End of the warning stream of the PowerShell command ==============================", Logger.Severity.Information)
            End If
        Catch ex As Exception
            Logger.WriteException("while copying the warning stream of the PowerShell command.", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Error records are also written at Information severity; only a failure to copy them is
    ''' logged as an error.
    ''' </summary>
    Private Shared Sub LogErrors(psEngine As PowerShell)
        Try
            If psEngine.Streams.[Error].Any Then
                Logger.Write("============================== Beginning of the error stream of the PowerShell command ==============================", Logger.Severity.Information)
                For Each e In psEngine.Streams.[Error]
                    Logger.Write(e.ToString, Logger.Severity.Information)
                Next
                Logger.Write("============================== End of the error stream of the PowerShell command ==============================", Logger.Severity.Information)
            End If
        Catch ex As Exception
            Logger.WriteException("while copying the error stream of the PowerShell command.", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub
End Class
