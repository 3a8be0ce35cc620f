' Keeps three random hex secrets (private key, salt and IV) in registry values through an
' IRegistry provider, rotates them with backups under "-Bak" names and can restore those backups;
' it also hashes files, checks the certificate of a signed file and narrows access rules on a
' registry key and a folder. RotateKeys acts only while the rotation date value is blank:
' RotateKeysNow refreshes each secret through GetPrivateKey, GetSalt and GetIvKey, which all go
' through GetEncryptionSliver, and then stamps the date. RotateKeys then compares current and
' backup values to judge success. RollbackKeyRotation copies the backups back but leaves the date
' in place, so a later RotateKeys will not rotate again.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports Microsoft.Win32
Imports QualaRex.CertManager
Imports TallaLin.Implementations
Imports TallaLin.Interfaces
Imports TorriLor.RegistryAccessRuleExtension
Imports VellaRix.Logger

Public Class Security

    ''' <summary>
    ''' Any non-blank value here makes RotateKeys treat the keys as already rotated; RotateKeysNow
    ''' writes it last.
    ''' </summary>
    Public Const KEY_ROTATION_VALUENAME As String = "LastRotationDate"
    ''' <summary>
    ''' These three value names, with "-Bak" appended, hold the previous value after a refresh in
    ''' GetEncryptionSliver.
    ''' </summary>
    Public Const PRIVATE_KEY_VALUENAME As String = "Data1"
    Public Const OfficialCN As String = "RallaTix"
    Public Const SALT_VALUENAME As String = "Data2"
    Public Const IV_VALUENAME As String = "Data3"

    ''' <summary>
    ''' Any exception from either hash, such as a missing or locked file, yields False instead of an
    ''' error. The comparison is case-sensitive, which matters because Base64 digests differ by
    ''' letter case.
    ''' </summary>
    Public Shared Function DigestEqual(filepath1 As String, filepath2 As String) As Boolean
        Try
            Dim digest1 As String = GetDigest(filepath1)
            Dim digest2 As String = GetDigest(filepath2)
            Return String.Compare(digest1, digest2, False) = 0
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Hashes the whole file with SHA-1 and returns the digest as Base64; the 20-byte digest always
    ''' gives 28 characters.
    ''' </summary>
    Public Shared Function GetDigest(filePath As String) As String
        Using hasher As New SHA1CryptoServiceProvider
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Return Convert.ToBase64String(hasher.ComputeHash(fs))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Hashes an in-memory copy of the file with its last byteCount bytes replaced by zeros, so two
    ''' files that differ only in that tail hash alike; the file on disk is not changed. Example: a
    ''' 100-byte file with byteCount 4 zeroes bytes 96 to 99 and then hashes all 100 bytes. With
    ''' byteCount 0 the result equals the plain digest; a byteCount larger than the file gives a
    ''' negative Position, which throws.
    ''' </summary>
    Public Shared Function GetDigest(filePath As String, byteCount As Integer) As String
        Using hasher As New SHA1CryptoServiceProvider
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Using stripped As New MemoryStream
                    fs.CopyTo(stripped)
                    stripped.Position = stripped.Length - byteCount
                    For i = 0 To byteCount - 1
                        stripped.WriteByte(0)
                    Next
                    ' CopyTo and the zero writes leave the stream at its end, so it must be
                    ' rewound or the hash would cover no bytes.
                    stripped.Position = 0
                    Return Convert.ToBase64String(hasher.ComputeHash(stripped))
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A fresh random default is generated on every call, even when the stored value is kept. It is
    ''' only written on refresh or through GetRegistryValueOrCreateDefault.
    ''' </summary>
    Public Shared Function GetIvKey(ByVal registryProvider As IRegistry, Optional refresh As Boolean = False) As String
        Return GetEncryptionSliver(registryProvider, refresh, IV_VALUENAME, GetRandomIvKey())
    End Function

    Public Shared Function GetPrivateKey(ByVal registryProvider As IRegistry, Optional refresh As Boolean = False) As String
        Return GetEncryptionSliver(registryProvider, refresh, PRIVATE_KEY_VALUENAME, GetRandomPrivateKey())
    End Function

    Public Shared Function GetSalt(ByVal registryProvider As IRegistry, Optional refresh As Boolean = False) As String
        Return GetEncryptionSliver(registryProvider, refresh, SALT_VALUENAME, GetRandomSalt())
    End Function
    ''' <summary>
    ''' All three backups must be non-blank before any value is written, so a missing backup leaves
    ''' the current keys untouched. The rotation date is not cleared.
    ''' </summary>
    Public Shared Sub RollbackKeyRotation(ByVal registryProvider As VelverenRegistry)
        Dim oldPrivateKey As String = registryProvider.GetRegistryValue(PRIVATE_KEY_VALUENAME & "-Bak")
        Dim oldSalt As String = registryProvider.GetRegistryValue(SALT_VALUENAME & "-Bak")
        Dim oldIv As String = registryProvider.GetRegistryValue(IV_VALUENAME & "-Bak")

        If String.IsNullOrWhiteSpace(oldPrivateKey) OrElse String.IsNullOrWhiteSpace(oldSalt) OrElse String.IsNullOrWhiteSpace(oldIv) Then
            Throw New InvalidOperationException("Rolling back key rotation is not possible. At least one backup key was not found. Consider re-entering your secrets")
        Else
            registryProvider.SetRegistryValue(PRIVATE_KEY_VALUENAME, oldPrivateKey)
            registryProvider.SetRegistryValue(SALT_VALUENAME, oldSalt)
            registryProvider.SetRegistryValue(IV_VALUENAME, oldIv)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when this call rotated and each new value differs from a non-blank backup.
    ''' Once the date is set, the method returns False without touching the keys. Example: on a
    ''' first run with no stored keys, GetEncryptionSliver writes no backups, so the blank backups
    ''' give False even though new keys and the date were written.
    ''' </summary>
    Public Shared Function RotateKeys(ByVal registryProvider As IRegistry) As Boolean
        Try
            ' If Keys have not been rotated yet
            If String.IsNullOrWhiteSpace(registryProvider.GetRegistryValue(KEY_ROTATION_VALUENAME)) Then
                Write("Keys have not been rotated yet, beginning key rotation.", Severity.Information)
                RotateKeysNow(registryProvider)

                Dim privateKey As String = registryProvider.GetRegistryValue(PRIVATE_KEY_VALUENAME)
                Dim salt As String = registryProvider.GetRegistryValue(SALT_VALUENAME)
                Dim iv As String = registryProvider.GetRegistryValue(IV_VALUENAME)

                Dim oldPrivateKey As String = registryProvider.GetRegistryValue(PRIVATE_KEY_VALUENAME & "-Bak")
                Dim oldSalt As String = registryProvider.GetRegistryValue(SALT_VALUENAME & "-Bak")
                Dim oldIv As String = registryProvider.GetRegistryValue(IV_VALUENAME & "-Bak")

                ' The equality checks catch a refresh that left a value the same as its backup.
                If String.IsNullOrWhiteSpace(oldPrivateKey) OrElse String.IsNullOrWhiteSpace(oldSalt) OrElse String.IsNullOrWhiteSpace(oldIv) _
                 OrElse privateKey = oldPrivateKey OrElse salt = oldSalt OrElse iv = oldIv Then
                    Write("The keys were not rotated successfully", Severity.WARNING)
                    Return False
                Else
                    Write("The keys were rotated successfully", Severity.Information)
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteException("while rotating keys", ex, Severity.WARNING)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads the signer certificate embedded in the signed file and runs X509Certificate2.Verify,
    ''' which builds a chain under the default policy, including revocation checking. An empty list
    ''' means the certificate passed. The outer catch covers load failures, such as an unsigned
    ''' file.
    ''' </summary>
    Public Shared Function TestCertValidationMethod(filePath As String) As List(Of String)
        Dim errors As New List(Of String)
        Try
            Write("Checking if the server is properly configured to use the new certificate verification method.")
            Dim cert As New X509Certificate2(X509Certificate.CreateFromSignedFile(filePath))
            Try
                If Not cert.Verify() Then
                    ' Certificate did not pass verification
                    Write("The certificate did not pass the verification")
                    ' The list from GetCertificateValidationErrors replaces the empty one, so its
                    ' contents are the whole result.
                    errors = GetCertificateValidationErrors(cert)
                Else
                    ' Certificate passed the verification, the server can differentiate if a certificate is revoked or not
                    Write("The server is properly configured to use the new certificate verification method")
                End If
            Catch ex As Exception
                WriteException("while verifying the certificate with the new method", ex, Severity.WARNING)
                errors.Add(ex.Message)
            End Try
        Catch ex As Exception
            WriteException("while cheking the compatibility of the server with the new certificate verification method", ex, Severity.WARNING)
            errors.Add(ex.Message)
        End Try

        Return errors
    End Function
    ''' <summary>
    ''' Opens the HKLM subkey writable, which needs administrative rights. If the key is absent,
    ''' OpenSubKey returns Nothing, and the call on it throws into the outer catch, which logs it.
    ''' The first pass reads explicit and inherited rules only to decide whether any change is
    ''' needed.
    ''' </summary>
    Public Shared Sub VerifyBaseRegistryKeyAcl(registryPath As String)
        Try
            Dim builtinUsersAccount As IdentityReference = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing).Translate(GetType(NTAccount))
            Using velverenSubKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine
                Using velverenSetupKey As RegistryKey = velverenSubKey.OpenSubKey(registryPath, True)
                    Dim regKeySecurity As RegistrySecurity = velverenSetupKey.GetAccessControl()
                    Dim accessRules As AuthorizationRuleCollection = regKeySecurity.GetAccessRules(True, True, GetType(NTAccount))
                    Dim removeRegistryAccessRules As Boolean = False
                    Dim builtinUsersAllowAccessRule As New List(Of RegistryAccessRule)

                    ' Find Allow rules for BUILTIN\Users
                    For Each rule As RegistryAccessRule In accessRules
                        ' The flag is set once; the remaining rules are still iterated but change
                        ' nothing.
                        If Not removeRegistryAccessRules AndAlso rule.IsBuiltinUsersAllowRule Then
                            Write("Identified at least one over permissioned Registry Access Rule", Severity.Information)
                            removeRegistryAccessRules = True
                        End If
                    Next

                    If removeRegistryAccessRules Then
                        Try
                            ' Protect It
                            regKeySecurity.SetAccessRuleProtection(True, True)
                            velverenSetupKey.SetAccessControl(regKeySecurity)

                            ' Re-reading after protection makes the copied rules appear among the
                            ' explicit-only rules fetched next.
                            regKeySecurity = velverenSetupKey.GetAccessControl()
                            accessRules = regKeySecurity.GetAccessRules(True, False, GetType(NTAccount))

                            For Each rule As RegistryAccessRule In accessRules
                                If rule.IsBuiltinUsersAllowRule Then
                                    Write("Identified an over permissioned Registry Access Rule - Remove Allow rule for BUILTIN\Users", Severity.Information)
                                    ' Remove allow rule
                                    regKeySecurity.RemoveAccessRule(rule)
                                End If
                            Next

                            ' Remove the allow rule for BUILTIN\Users
                            velverenSetupKey.SetAccessControl(regKeySecurity)
                            Write("Rule removed for Allow BUILTIN\Users", Severity.Information)
                        Catch ex As Exception
                            WriteException($"while updating the security of the RallaTix registry area ({registryPath})", ex, Severity.WARNING)
                        End Try
                    End If
                End Using
            End Using
        Catch ex As Exception
            WriteException($"while gathering the security of the RallaTix registry area ({registryPath})", ex, Severity.WARNING)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the registry check, this always protects the folder first when it is unprotected,
    ''' even if no Users rule exists, so inherited rules become explicit copies. The folder's
    ''' security is written back only if a rule was removed.
    ''' </summary>
    Public Shared Sub VerifyFolderPermissions(path As String)
        Try
            Dim dirInfo As New DirectoryInfo(path)
            Dim dirSec As DirectorySecurity = dirInfo.GetAccessControl()
            If Not dirSec.AreAccessRulesProtected Then
                dirSec.SetAccessRuleProtection(True, True)
                dirInfo.SetAccessControl(dirSec)
            End If

            ' Find Allow rules for BUILTIN\Users
            dirSec = dirInfo.GetAccessControl()

            ' Rules are matched by SID rather than account name, so the check does not depend on
            ' the localized group name.
            Dim users As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
            Dim removeFileSystemAccessRules As Boolean = False
            For Each rule As FileSystemAccessRule In dirSec.GetAccessRules(True, False, GetType(SecurityIdentifier))
                If rule.IdentityReference = users AndAlso rule.AccessControlType = AccessControlType.Allow Then
                    Write("Identified an over permissioned FileSystem Access Rule - Removing Allow rule for BUILTIN\Users", Severity.Information)
                    ' Remove allow rule
                    dirSec.RemoveAccessRule(rule)
                    removeFileSystemAccessRules = True
                End If
            Next

            If removeFileSystemAccessRules Then
                dirInfo.SetAccessControl(dirSec)
            End If
        Catch ex As Exception
            WriteException("while verifying folder permissions", ex, Severity.WARNING)
        End Try
    End Sub

    ''' <summary>
    ''' On refresh, a non-empty current value is copied to "-Bak" and then overwritten with
    ''' defaultValue. An empty current value writes no backup, so any older backup stays. Failures
    ''' are logged and rethrown, which stops RotateKeysNow before it stamps the date. The result is
    ''' read back through GetRegistryValueOrCreateDefault.
    ''' </summary>
    Private Shared Function GetEncryptionSliver(ByVal registryProvider As IRegistry, refresh As Boolean, valueName As String, defaultValue As String) As String
        If refresh Then
            Try
                ' Key must be rotated. Backup old key and create new one
                Dim oldKey As String = registryProvider.GetRegistryValue(valueName)
                If Not String.IsNullOrEmpty(oldKey) Then
                    registryProvider.SetRegistryValue(valueName & "-Bak", oldKey)
                End If
                registryProvider.SetRegistryValue(valueName, defaultValue)
            Catch ex As Exception
                WriteException("while rotating encryption keys", ex, Severity.WARNING)
                Throw
            End Try
        End If

        Return registryProvider.GetRegistryValueOrCreateDefault(valueName, defaultValue)
    End Function

    ''' <summary>
    ''' 8 random bytes give a 16-character hex IV; GetRandomPrivateKey and GetRandomSalt use 16
    ''' bytes, giving 32 characters.
    ''' </summary>
    Private Shared Function GetRandomIvKey() As String
        Return GetRandomHexString(8)
    End Function

    Private Shared Function GetRandomPrivateKey() As String
        Return GetRandomHexString(16)
    End Function

    Private Shared Function GetRandomSalt() As String
        Return GetRandomHexString(16)
    End Function

    Private Shared Function GetRandomHexString(byteCount As Integer) As String
        Dim bytes(byteCount - 1) As Byte
        Using rng As New RNGCryptoServiceProvider
            rng.GetBytes(bytes)
        End Using
        ' Each byte becomes two hex characters, for example bytes AB and 01 give "AB-01" and then
        ' "ab01".
        Return BitConverter.ToString(bytes).Replace("-", String.Empty).ToLowerInvariant()
    End Function


    ''' <summary>
    ''' The secrets are refreshed in a fixed order, and the date is written only after all three
    ''' succeed, because an exception from GetEncryptionSliver propagates out of here.
    ''' </summary>
    Private Shared Sub RotateKeysNow(ByVal registryProvider As IRegistry)

        ' Generating a random value forces a rotation
        GetPrivateKey(registryProvider, True)
        GetSalt(registryProvider, True)
        GetIvKey(registryProvider, True)

        ' The "s" format writes local time as yyyy-MM-ddTHH:mm:ss with no zone, using the
        ' invariant culture.
        registryProvider.SetRegistryValue(KEY_ROTATION_VALUENAME, Date.Now.ToString("s", System.Globalization.CultureInfo.InvariantCulture))

    End Sub

End Class
