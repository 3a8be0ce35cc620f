Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports CERTENROLLLib
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.UpdateServices.Administration
Imports CylaTra
Imports System.Management
Imports VellaRix.Logger

Public Class CertManager

#Region "Members"

    ''' <summary>
    ''' Raised by the private GetCertificateStatus after a background status check, passing this
    ''' instance so handlers can read CertificateStatus and ExpirationDate. Because the check runs
    ''' through Task.Factory.StartNew, handlers run on a worker thread, not on the thread that
    ''' called GetCertificateStatusAsync.
    ''' </summary>
    Public Event CertificateStatusCompleted(ByVal status As CertManager)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Starts as Unknown with the default Date value until a status check runs, so a reader can
    ''' tell that no result exists yet.
    ''' </summary>
    Sub New()
        CertificateStatus = CertVerificationFailedReasons.Unknown
        ExpirationDate = New Date()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' GetCertificateStatus gives this property exactly one value: Unknown, None, Expired,
    ''' Near_Expiration or Missing. The flags are never combined here, unlike in
    ''' CheckCertificateValidity.
    ''' </summary>
    Property CertificateStatus As CertVerificationFailedReasons
    ''' <summary>
    ''' Holds the certificate's NotAfter, or the default Date value when no certificate was found or
    ''' the check has not run.
    ''' </summary>
    Property ExpirationDate As Date

    ''' <summary>
    ''' Public key algorithm OIDs
    ''' </summary>
    Public Const RSA As String = "1.2.840.113549.1.1.1"
    Public Const DSA As String = "1.2.840.10040.4.1"
    Public Const ECC As String = "1.2.840.10045.2.1"
#End Region

#Region "Methods - Code Signing"

    ''' <summary>
    ''' Opens the standard Windows certificate dialog. Any failure is logged and swallowed, so
    ''' callers get no signal that nothing was shown.
    ''' </summary>
    Public Shared Sub DisplayCertificate(ByVal cert As X509Certificate2)
        Try
            X509Certificate2UI.DisplayCertificate(cert)
        Catch ex As Exception
            WriteException("while displaying a certificate", ex, Severity.Errors, "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Get the WSUS Code Signing as available in WSUS Configuration
    ''' </summary>
    Public Shared Function GetCodeSigningCertificateFromWsus() As X509Certificate2
        ' Stays Nothing unless both the export and the load succeed, so the final Return yields
        ' Nothing on every failure path.
        Dim cert As X509Certificate2 = Nothing
        ' The certificate is exported to a temporary file scoped by this Using block and is read
        ' into the X509Certificate2 while that file still exists.
        Using certfile As New DisposableFile
            Try
                If SaveCodeSigningCertificate(certfile.FullName) Then
                    cert = New X509Certificate2(certfile.FullName)
                    Write(My.Resources.Debug_ExtractCertSuccess, Severity.Debug)
                    Return cert
                End If
            Catch ex As Exception
                Dim errMessage As String = My.Resources.Err_ExtractCert
                ' Only an exception message that starts with the literal %1 gets an extra
                ' reference appended to the error text. Every other message is logged as it is.
                If ex.Message.StartsWith("%1") Then
                    errMessage &= " See Kb: https://kb.example/wsus-error-message-1-is-not-a-valid-win32-application"
                End If
                Write($"{errMessage} {certfile.FullName} : {ex.Message}", Severity.Errors)
            End Try
        End Using
        ' Reached after any failure, including SaveCodeSigningCertificate returning False, so both
        ' paths log the same warning.
        Write(My.Resources.Warning_ExtractCertFailed, Severity.Warning)
        Return cert
    End Function

    ''' <summary>
    ''' Get all code signing certificate from Windows Certificate Stores (Personal, WSUS Store)
    ''' </summary>
    Public Shared Function GetCodeSigningCertificatesFromWindowsStores() As List(Of InstalledCertificate)
        Dim result As New List(Of InstalledCertificate)

        ' Personal Store
        Write("Searching for code signing certificates in Windows store.", Severity.Information)
        ' Personal store results come first and WSUS store results follow. The two lists are
        ' concatenated without removing a certificate that appears in both.
        result.AddRange(GetCodeSigningCertificatesFromWindowsStore(String.Empty))

        ' WSUS Store
        Write("Searching for code signing certificates in WSUS store.", Severity.Information)
        ' Each entry records the store name it came from: personal store entries carry an empty
        ' name, and these carry WSUS.
        result.AddRange(GetCodeSigningCertificatesFromWindowsStore("WSUS"))

        Return result
    End Function

    ''' <summary>
    ''' Unlike the code signing search, this accepts any certificate in the LocalMachine personal
    ''' store that has a private key and is inside its validity window, whatever its key usage.
    ''' </summary>
    Public Shared Function GetCertificatesFromWindowsStores() As List(Of InstalledCertificate)
        Dim result As New List(Of InstalledCertificate)
        Dim store As X509Store = Nothing

        Try
            ' The constructor without a store name opens the local machine personal (My) store.
            store = New X509Store(StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadOnly)

            Dim cert As X509Certificate2
            For Each cert In store.Certificates
                ' Both date bounds are strict, so a certificate is pruned exactly at NotBefore or
                ' NotAfter. For example, a certificate whose NotAfter was one hour ago is logged
                ' as pruned and skipped.
                If cert.HasPrivateKey AndAlso (Now() < cert.NotAfter) AndAlso (Now() > cert.NotBefore) Then
                    result.Add(New InstalledCertificate(String.Empty, cert))
                Else ' ignore invalid certificates
                    Write($"Pruning {cert.FriendlyName} [{cert.Thumbprint}] because it is not a valid certificate", Severity.Debug)
                End If
            Next
        Catch ex As Exception
            WriteException("while searching for certificates", ex, Severity.Errors, "", False)
        Finally
            ' An error ends the scan but keeps what was already collected. A failing Close is
            ' swallowed so it cannot replace that result.
            Try
                If store IsNot Nothing Then
                    store.Close()
                End If
            Catch
            End Try
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Applies the same filter as GetCertificatesFromWindowsStores plus IsCodeSigning. The
    ''' storeName passed in, even when empty, is stored in each InstalledCertificate.
    ''' </summary>
    Private Shared Function GetCodeSigningCertificatesFromWindowsStore(ByVal storeName As String) As List(Of InstalledCertificate)
        Dim result As New List(Of InstalledCertificate)
        Dim store As X509Store = Nothing

        Try
            ' An empty or whitespace name selects the local machine personal store. Any other
            ' text, for example WSUS, is used as the store name.
            If Not String.IsNullOrWhiteSpace(storeName) Then
                store = New X509Store(storeName, StoreLocation.LocalMachine)
            Else
                store = New X509Store(StoreLocation.LocalMachine)
            End If
            store.Open(OpenFlags.ReadOnly)

            Dim cert As X509Certificate2
            For Each cert In store.Certificates
                ' AndAlso short-circuits, so IsCodeSigning and the date checks run only for
                ' certificates that have a private key.
                If cert.HasPrivateKey AndAlso IsCodeSigning(cert) AndAlso (Now() < cert.NotAfter) AndAlso (Now() > cert.NotBefore) Then
                    result.Add(New InstalledCertificate(storeName, cert))

                Else ' ignore invalid certificates
                    Write($"Pruning {cert.FriendlyName} [{cert.Thumbprint}] because it is not a valid code signing certificate", Severity.Debug)
                End If
            Next
        Catch ex As Exception
            WriteException("while searching for code signing certificates", ex, Severity.Errors, "", False)
        Finally
            Try
                If store IsNot Nothing Then
                    store.Close()
                End If
            Catch
            End Try
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the first certificate in the named LocalMachine store whose thumbprint matches
    ''' ignoring case, so a lowercase thumbprint still matches. Spaces or separators in the input
    ''' make the comparison fail. Returns Nothing after a warning when nothing matches, or after an
    ''' error log when the store cannot be opened.
    ''' </summary>
    Public Shared Function GetCertificate(ByVal thumbprint As String, ByVal storeName As String) As X509Certificate2
        Try
            Using store As New X509Store(storeName, StoreLocation.LocalMachine)
                store.Open(OpenFlags.ReadOnly)

                Dim cert As X509Certificate2
                For Each cert In store.Certificates
                    If String.Compare(thumbprint, cert.Thumbprint, True) = 0 Then
                        store.Close()
                        Return cert
                    End If
                Next
            End Using

            Write($"Cannot retrieve certificate with thumbprint [{thumbprint}] in store [{storeName}]", Severity.Warning)

        Catch ex As Exception
            Write($"Cannot retrieve certificate with thumbprint [{thumbprint}] in store [{storeName}]: {ex.Message}", Severity.Errors)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Asks the current WSUS configuration to write its signing certificate to filename. Success is
    ''' judged only by whether the file exists afterwards. Exceptions from the WSUS calls are not
    ''' caught here, so callers must handle them. The ByRef parameter is only read.
    ''' </summary>
    Public Shared Function SaveCodeSigningCertificate(ByRef filename As String) As Boolean
        Dim myUpdateServerConfig As IUpdateServerConfiguration = AdminProxy.GetUpdateServer().GetConfiguration()
        Write(My.Resources.Debug_ExportCert + filename, Severity.Debug)
        myUpdateServerConfig.GetSigningCertificate(filename)
        Return New FileInfo(filename).Exists
    End Function

    ''' <summary>
    ''' Sets the signing certificate from the PFX and password, saves it, then exports the stored
    ''' certificate back from WSUS for the trust stores instead of reusing the PFX. Nothing here is
    ''' caught, so a bad file or password stops before any trust store is touched.
    ''' </summary>
    Public Shared Sub ImportCertificateIntoWsus(pfxFilename As String, ByRef password As String)
        ' Import Cert & Private Key
        Write($"{My.Resources.Debug_ImportCert} {pfxFilename}", Severity.Debug)
        Dim myUpdateServerConfig As IUpdateServerConfiguration = AdminProxy.GetUpdateServer().GetConfiguration()
        myUpdateServerConfig.SetSigningCertificate(pfxFilename, password)
        ' Save runs before the export below, which fetches a fresh configuration through
        ' SaveCodeSigningCertificate.
        myUpdateServerConfig.Save()
        Write(My.Resources.Info_ImportCertSuccess, Severity.Information)

        ' Setup Trust for Clients
        Using tempdir As New DisposableFolder()
            Dim tempCert As String = Path.Combine(tempdir.FullName, "temp.cer")
            ' If the export leaves no file, both trust store steps are skipped without any log
            ' entry.
            If CertManager.SaveCodeSigningCertificate(tempCert) Then
                ' Only a certificate whose subject and issuer names match goes into Root. Every
                ' exported certificate, self-signed or not, goes into Trusted Publishers.
                If CertManager.IsSelfSigned(tempCert) Then
                    CertManager.InstallCertificate(tempCert, StoreName.Root)
                    Write(My.Resources.Info_AddCertIntoRootStore, Severity.Information)
                End If
                CertManager.InstallCertificate(tempCert, StoreName.TrustedPublisher)
                Write(My.Resources.Info_AddCertIntoPublisherStore, Severity.Information)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Lets WSUS select or create its own certificate through the parameterless
    ''' SetSigningCertificate. Before that, the WSusCertServer service is switched from Disabled to
    ''' Manual and EnableSelfSignedCertificates is set to 1. Failures in either preparation step are
    ''' only logged, so the WSUS call still runs.
    ''' </summary>
    Public Shared Sub SetSigningCertificateDefault()
        ' Import Cert & Private Key
        Write($"{My.Resources.Debug_ImportCert} Default WSUS Code Signing Certificate", Severity.Debug)

        ' Enable Required Services
        ' WSusCertServer 
        TestWsusCertService()
        ' AllowSelfSigned
        TestAllowSelfSigned()

        ' Create or Select Certificate
        Dim myUpdateServerConfig As IUpdateServerConfiguration = AdminProxy.GetUpdateServer().GetConfiguration()
        myUpdateServerConfig.SetSigningCertificate()
        myUpdateServerConfig.Save()
        Write(My.Resources.Info_ImportCertSuccess, Severity.Information)

        ' Setup Trust for Clients
        Using tempdir As New DisposableFolder()
            Dim tempCert As String = Path.Combine(tempdir.FullName, "temp.cer")
            ' Uses the same trust setup as ImportCertificateIntoWsus: Root only when self-signed,
            ' Trusted Publishers always.
            If CertManager.SaveCodeSigningCertificate(tempCert) Then
                If CertManager.IsSelfSigned(tempCert) Then
                    CertManager.InstallCertificate(tempCert, StoreName.Root)
                    Write(My.Resources.Info_AddCertIntoRootStore, Severity.Information)
                End If
                CertManager.InstallCertificate(tempCert, StoreName.TrustedPublisher)
                Write(My.Resources.Info_AddCertIntoPublisherStore, Severity.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns at once and runs the check on a thread pool task, so the outcome arrives only
    ''' through CertificateStatusCompleted. The task is not returned, so the caller cannot await it
    ''' or observe an exception that escapes it.
    ''' </summary>
    Public Sub GetCertificateStatusAsync()
        Write(My.Resources.Debug_GetCertStatus, Severity.Debug)
        Task.Factory.StartNew(Sub()
                                  GetCertificateStatus()
                              End Sub)
    End Sub

    ''' <summary>
    ''' The event is raised whatever the outcome, because the one-argument overload catches its own
    ''' exceptions after resetting both properties.
    ''' </summary>
    Private Sub GetCertificateStatus()
        GetCertificateStatus(GetCodeSigningCertificateFromWsus)
        RaiseEvent CertificateStatusCompleted(Me)
    End Sub

    ''' <summary>
    ''' Resets both properties first so values from an earlier check never survive. For example,
    ''' NotAfter 10 days ahead gives Near_Expiration, 45 days ahead gives None, and at or past
    ''' NotAfter gives Expired. NotBefore, key strength and usage are not checked here.
    ''' </summary>
    Public Sub GetCertificateStatus(ByVal cert As X509Certificate2)
        ExpirationDate = New Date
        CertificateStatus = CertVerificationFailedReasons.Unknown

        Try
            If (cert IsNot Nothing) Then
                ExpirationDate = cert.NotAfter
                Write($"{My.Resources.Info_CertExpirationDate} {ExpirationDate}", Severity.Information)

                CertificateStatus = CertVerificationFailedReasons.None
                ' Uses local Now, which is the same time basis X509Certificate2 uses for NotAfter.
                If Now >= ExpirationDate Then
                    Write(My.Resources.Debug_CertIsExpired, Severity.Debug)
                    CertificateStatus = CertVerificationFailedReasons.Expired
                ElseIf (ExpirationDate.Subtract(Now).TotalDays <= 30) Then
                    Write(My.Resources.Debug_CertIsNearExpiration, Severity.Debug)
                    CertificateStatus = CertVerificationFailedReasons.Near_Expiration
                End If
            Else
                Write(My.Resources.Info_CertificateNoFound, Severity.Debug)
                CertificateStatus = CertVerificationFailedReasons.Missing
            End If
        Catch ex As Exception
            Write($"{My.Resources.Err_GetCertStatus}{ex.Message}", Severity.Errors)
        End Try
    End Sub

    Public Shared Function CheckCertificateValidity(ByVal pfxfilename As String, ByVal password As String) As CertVerificationFailedReasons
        Try
            ' A wrong password or unreadable file throws in this constructor and is reported as
            ' Unknown instead of a flag combination.
            Return CheckCertificateValidity(New X509Certificate2(pfxfilename, password))
        Catch ex As Exception
            Write($"{My.Resources.Err_CertVerificationFailed}{ex.Message}", Severity.Errors)
        End Try
        Return CertVerificationFailedReasons.Unknown
    End Function


    ''' <summary>
    '''     Check the certificate validity.
    ''' </summary>
    ''' <param name="certificate">The X509Certificate2 object that needs to be tested.</param>
    ''' <returns>Returns the reasons why the certificate is not valid (None if it is valid).</returns>
    Public Shared Function CheckCertificateValidity(ByVal certificate As X509Certificate2) As CertVerificationFailedReasons
        ' Starts at None and ORs in one flag for each failed test, so problems combine. For
        ' example, no private key plus expired gives No_Private_Key Or Expired = &H9. Any
        ' exception outside the key-length test discards the collected flags and returns Unknown
        ' alone, which is also the result for a Nothing certificate.
        Dim result As CertVerificationFailedReasons = CertVerificationFailedReasons.None
        Try
            ' Captured once so the NotBefore and NotAfter tests compare against the same instant.
            Dim now As DateTime = DateTime.Now

            'Check if there is a private key
            If Not certificate.HasPrivateKey Then
                result = result Or CertVerificationFailedReasons.No_Private_Key
            Else
                ' Is the Private key long enough (at least 2048 or 256 bits)
                Try
                    Dim keyLengthOk As Boolean = True
                    ' The public key OID chooses the private key accessor. Any algorithm other
                    ' than the RSA, DSA and ECC constants leaves keyLengthOk True, so it is never
                    ' flagged as weak.
                    Select Case certificate.PublicKey.Oid.Value
                        Case RSA
                            ' RSA and DSA need at least 2048 bits and ECC at least 256. For
                            ' example, a 1024-bit RSA key adds Weak_Private_Key (&H2) and a
                            ' 256-bit ECC key passes. An accessor that returns Nothing also leaves
                            ' the check passing.
                            Using privatekey As RSA = certificate.GetRSAPrivateKey()
                                If privatekey IsNot Nothing Then
                                    Write($"Private key algorithm: {privatekey.SignatureAlgorithm}", Severity.Debug)
                                    keyLengthOk = privatekey.KeySize >= 2048
                                End If
                            End Using
                        Case DSA
                            Using privatekey As DSA = certificate.GetDSAPrivateKey()
                                If privatekey IsNot Nothing Then
                                    Write($"Private key algorithm: {privatekey.SignatureAlgorithm}", Severity.Debug)
                                    keyLengthOk = privatekey.KeySize >= 2048
                                End If
                            End Using
                        Case ECC
                            Using privatekey As ECDsa = certificate.GetECDsaPrivateKey()
                                If privatekey IsNot Nothing Then
                                    Write($"Private key algorithm: {privatekey.SignatureAlgorithm}", Severity.Debug)
                                    keyLengthOk = privatekey.KeySize >= 256
                                End If
                            End Using
                    End Select

                    If Not keyLengthOk Then
                        result = result Or CertVerificationFailedReasons.Weak_Private_Key
                    End If

                Catch
                    ' A failure while reading the key is logged and the weak-key flag is not set.
                    ' The date and usage tests below still run.
                    Write("The private key length cannot be tested. Assuming it is at least 1024 bits", Severity.Information)
                End Try
            End If

            ' Check the certificate notBefore date
            If (now < certificate.NotBefore) Then
                ' Only strictly before NotBefore counts as not yet valid; the NotBefore instant
                ' itself passes.
                result = result Or CertVerificationFailedReasons.Not_Yet_Valid
            End If

            ' Check the certificate notAfter date
            If now >= certificate.NotAfter Then
                ' Expired and Near_Expiration exclude each other. The 30-day window matches
                ' GetCertificateStatus, so 12 days left adds &H20.
                result = result Or CertVerificationFailedReasons.Expired
            ElseIf (certificate.NotAfter.Subtract(now).TotalDays <= 30) Then
                result = result Or CertVerificationFailedReasons.Near_Expiration
            End If

            'Check if Code signing extension is present
            If Not IsCodeSigning(certificate) Then
                ' A certificate with no enhanced key usage extension at all is flagged here too.
                result = result Or CertVerificationFailedReasons.Not_For_Code_Signing
            End If

        Catch ex As Exception
            result = CertVerificationFailedReasons.Unknown
            Write($"{My.Resources.Err_CertVerificationFailed}{ex.Message}", Severity.Errors)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds text such as "RSA (2048 Bits)" from the public key. The method has three outcomes: an
    ''' unrecognised OID returns "Unsupported algorithm", a Nothing key, a zero size or any
    ''' exception returns an empty string, and everything else returns the description.
    ''' </summary>
    Public Shared Function GetCertPublicKey(ByVal certificate As X509Certificate2) As String
        Try
            Dim publicKey As String = String.Empty
            Dim keyLength As Integer = 0
            Dim algorithm As String = String.Empty
            Select Case certificate.PublicKey.Oid.Value
                Case RSA
                    Using rsaKey As RSA = certificate.GetRSAPublicKey()
                        If rsaKey IsNot Nothing Then
                            keyLength = rsaKey.KeySize
                            algorithm = "RSA"
                        End If
                    End Using
                Case DSA
                    Using dsaKey As DSA = certificate.GetDSAPublicKey()
                        If dsaKey IsNot Nothing Then
                            keyLength = dsaKey.KeySize
                            algorithm = "DSA"
                        End If
                    End Using
                Case ECC
                    Using eccKey As ECDsa = certificate.GetECDsaPublicKey()
                        If eccKey IsNot Nothing Then
                            keyLength = eccKey.KeySize
                            algorithm = "ECC"
                        End If
                    End Using
                Case Else
                    Write($"Unsupported public key algorithm: {certificate.PublicKey.Oid.FriendlyName}", Severity.Warning)
                    Return "Unsupported algorithm"
            End Select

            ' Both an algorithm name and a positive size are needed to build the text. Otherwise
            ' the method falls through to the empty string.
            If Not String.IsNullOrEmpty(algorithm) AndAlso keyLength > 0 Then
                publicKey = $"{algorithm} ({keyLength} Bits)"
                Write($"Public key algorithm: {publicKey}", Severity.Debug)
                Return publicKey
            End If

        Catch ex As Exception
            Write($"An error occurred while getting the public key: {ex.Message}", Severity.Errors)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates a self-signed certificate, writes it as a PFX into a temporary folder and imports
    ''' that file into WSUS. Lifetime is in years and keyLength is in bits; both go unchanged to
    ''' CreateSelfSignedCertificate.
    ''' </summary>
    Public Shared Sub UseSelfSignedCertificate(ByVal subject As String,
                ByVal friendlyName As String, ByVal lifetime As Integer, ByVal keyLength As Integer)
        Write(My.Resources.Info_CreatingSelfSignedCert, Severity.Information)
        Dim selfsigncert As X509Certificate2 = CertManager.
                   CreateSelfSignedCertificate(subject, friendlyName, lifetime, keyLength)

        Using tempdir As New DisposableFolder()

            Dim pfxFilePath As String = Path.Combine(tempdir.FullName, "temp.pfx")
            ' A new random password protects the PFX while it exists on disk and is passed
            ' straight to ImportCertificateIntoWsus. It is not kept anywhere else.
            Dim pfxPassword As String = Guid.NewGuid().ToString()
            ' Exporting with the private key works because CreateSelfSignedCertificate loads the
            ' certificate with the Exportable flag.
            Dim bytes As Byte() = selfsigncert.Export(X509ContentType.Pfx, pfxPassword)
            ' FileMode.Create overwrites any earlier temp.pfx. The stream is closed before the
            ' import reads the file.
            Using writer As New FileStream(pfxFilePath, FileMode.Create)
                writer.Write(bytes, 0, bytes.Length)
            End Using

            ' Configure the WSUS CodeSigning Certificate
            ImportCertificateIntoWsus(pfxFilePath, pfxPassword)

        End Using
    End Sub

    ''' <summary>
    ''' Drives the CertEnroll enrollment object. A self-signed request is built with a new machine
    ''' key, its base64 output is fed straight back through InstallResponse, and the installed
    ''' certificate and key are exported as a PFX and loaded into memory. COM failures propagate to
    ''' the caller.
    ''' </summary>
    Public Shared Function CreateSelfSignedCertificate(ByVal subjectName As String,
                                                       ByVal friendlyName As String,
                                                       ByVal lifetime As Integer,
                                                       ByVal keyLength As Integer) As X509Certificate2
        Write("Creating SelfSigned Cert", Severity.Debug)
        Dim enrollment As IX509Enrollment2 = New CX509Enrollment()
        Dim cert As String
        enrollment.InitializeFromRequest(GetCertificateRequest(GetDistinguishedName(subjectName), GetEnhancedKeyUsage(),
                                                               GetHashAlgorithm(), lifetime, keyLength))
        enrollment.CertificateFriendlyName = friendlyName
        'Output the request in base64
        cert = enrollment.CreateRequest(EncodingType.XCN_CRYPT_STRING_BASE64)
        ' AllowUntrustedCertificate lets the enrollment accept a certificate that does not chain
        ' to a trusted root, which a self-signed one cannot do at this point.
        enrollment.InstallResponse(InstallResponseRestrictionFlags.AllowUntrustedCertificate, cert, EncodingType.XCN_CRYPT_STRING_BASE64, [String].Empty)
        ' The empty PFX password here matches the empty password used to load the bytes below.
        ' Exportable on that load is what lets UseSelfSignedCertificate export the key again.
        Dim privatekey As String = enrollment.CreatePFX([String].Empty, PFXExportOptions.PFXExportChainWithRoot, EncodingType.XCN_CRYPT_STRING_BASE64)
        'Convert base64 to byte[]
        Dim byteArray As Byte() = Convert.FromBase64String(privatekey)
        'Instantiate certificate
        Dim result As New X509Certificate2(byteArray, [String].Empty, X509KeyStorageFlags.Exportable)

        Return result
    End Function

    ''' <summary>
    ''' Create a X500DistinguishedName object
    ''' </summary>
    ''' <param name="subjectName">The subject to give the X500DistinguishedName</param>
    ''' <returns>The X500DistinguishedName object</returns>
    Private Shared Function GetDistinguishedName(ByVal subjectName As String) As CX500DistinguishedName
        Write("Get DistinguishedName", Severity.Debug)
        Dim dn As CX500DistinguishedName = New CX500DistinguishedName
        ' Prefixes CN= to the given text, so a subject of Patch Signing becomes CN=Patch Signing.
        ' GetCertificateRequest uses this same object as both subject and issuer.
        dn.Encode("CN=" + subjectName, X500NameFlags.XCN_CERT_NAME_STR_NONE)
        Return dn
    End Function

#Region "Sign"
    ''' <summary>
    ''' Sign a text file (.cmd, .ps1 or .psm1) using a certificate from a local store
    ''' </summary>
    ''' <param name="filePath">The file to sign</param>
    ''' <param name="timestampServerUrl">The timestamp server URL (e.g., http://timestamp.digicert.com) (optional)</param>
    ''' <param name="thumbprint">The certificate thumbprint (optional)</param>
    ''' <param name="storeName">The store name (optional)</param>
    ''' <param name="enforceTimestamping">Specify if a failure during timestamping will be blocking</param>
    Public Shared Sub SignTextFile(ByVal filePath As String,
                                   ByVal timestampServerUrl As String,
                                   ByVal thumbprint As String,
                                   ByVal storeName As String,
                                   ByVal enforceTimestamping As Boolean)
        Write($"Signing {filePath} with the code signing certificate [Thumbprint={thumbprint}][Store=LocalMachine\{storeName}]", Severity.Information)

        ' The registry value selects the route. Any nonzero UseLegacyMethodToSignScript goes
        ' straight to the PowerShell command. Zero, or a missing or unreadable value, tries the
        ' native method first and falls back to PowerShell only if it throws.
        Dim useLegacySigningMethod As Boolean = GetRegistryValueAsInteger("SOFTWARE\RallaTix Publishing Service",
                                                                          "UseLegacyMethodToSignScript", 0) <> 0

        ' get the cert
        Dim codeSigningCert As X509Certificate2 = GetCertificate(thumbprint, storeName)
        ' GetCertificate returns Nothing on a miss. The null-conditional keeps this log line from
        ' throwing, and that Nothing is passed on to FileSigner unchanged.
        Write($"Code signing certificate signature algorithm: {codeSigningCert?.SignatureAlgorithm.FriendlyName}", Severity.Information)

        If useLegacySigningMethod Then
            ' process using PowerShell command
            Write("Native method is disable by registry setting [UseLegacyMethodToSignScript]. Using PowerShell command…", Severity.Information)
            FileSigner.SignFileWithPowerShellCommand(filePath, timestampServerUrl, codeSigningCert, thumbprint, storeName, enforceTimestamping)
        Else
            ' try to process using native method
            Write("Signing with Windows native method…", Severity.Information)
            Try
                FileSigner.SignFileWithNativeMethod(FileSigner.SigningOption.AddFullCertificateChainExceptRoot,
                                                    filePath,
                                                    codeSigningCert,
                                                    timestampServerUrl,
                                                    enforceTimestamping)
                Write("Successfully signed with Windows native method", Severity.Information)
            Catch ex As Exception
                ' if native method fail, process using a PowerShell command as backup method
                Write($"Failed to sign the file using native method. [{ex.Message}]. Trying with PowerShell command…", Severity.Information)
                ' The fallback receives the thumbprint and store name as well as the certificate
                ' object. An exception from the fallback itself is not caught here.
                FileSigner.SignFileWithPowerShellCommand(filePath, timestampServerUrl, codeSigningCert, thumbprint, storeName, enforceTimestamping)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the first certificate in the LocalMachine personal store with the same hash string
    ''' as publicCert, or Nothing if none matches.
    ''' </summary>
    Private Shared Function GetPrivateCertificate(ByRef publicCert As X509Certificate2) As X509Certificate2
        Dim result As X509Certificate2 = Nothing

        Dim store As New X509Store(StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)

        Dim cert As X509Certificate2
        For Each cert In store.Certificates
            If String.Compare(cert.GetCertHashString, publicCert.GetCertHashString) = 0 Then
                result = cert
                Exit For
            End If
        Next

        Return result
    End Function

    Private Shared Function GetHashAlgorithm() As CObjectId
        Write("Get Hash Algo", Severity.Debug)
        Dim Sha512 As CObjectId = New CObjectId
        ' Selects SHA512 as the signature hash for certificates built by GetCertificateRequest.
        Sha512.InitializeFromAlgorithmName(ObjectIdGroupId.XCN_CRYPT_HASH_ALG_OID_GROUP_ID, ObjectIdPublicKeyFlags.XCN_CRYPT_OID_INFO_PUBKEY_ANY, AlgorithmFlags.AlgorithmFlagsNone, "SHA512")
        Return Sha512
    End Function

    Private Shared Function GetEnhancedKeyUsage() As CX509ExtensionEnhancedKeyUsage
        Write("Get Enhanced key usage", Severity.Debug)
        Dim codeSigning As CObjectId = New CObjectId
        ' This is the code signing usage value that IsCodeSigning looks for, so certificates
        ' created here pass that test and the Not_For_Code_Signing check.
        codeSigning.InitializeFromValue("1.3.6.1.5.5.7.3.3")

        Dim oIDs As CObjectIds = New CObjectIds
        oIDs.Add(codeSigning)

        Dim eku As CX509ExtensionEnhancedKeyUsage = New CX509ExtensionEnhancedKeyUsage
        eku.InitializeEncode(oIDs)

        Return eku
    End Function

    ''' <summary>
    ''' Create a private key that is persisted on the computer
    ''' </summary>
    ''' <param name="keyLength">Specifies the length, in bits, of the public or private key.</param>
    ''' <returns>The private key object</returns>
    Private Shared Function GetNewPrivateKey(ByVal keyLength As Integer) As CX509PrivateKey
        Write("Get new private key", Severity.Debug)
        Dim myNewPrivateKey As IX509PrivateKey = CreateObject("X509Enrollment.CX509PrivateKey")
        ' Plaintext export is allowed so that the CreatePFX call in CreateSelfSignedCertificate
        ' can include the private key.
        myNewPrivateKey.ExportPolicy = X509PrivateKeyExportFlags.XCN_NCRYPT_ALLOW_PLAINTEXT_EXPORT_FLAG
        myNewPrivateKey.KeySpec = X509KeySpec.XCN_AT_SIGNATURE
        ' Lengths below 1024 are raised to 1024, so 512 becomes 1024 while 2048 or 4096 pass
        ' through. CheckCertificateValidity flags RSA keys under 2048 even though they are
        ' accepted here.
        myNewPrivateKey.Length = Math.Max(1024, keyLength)
        ' The machine context matches ContextMachine in GetCertificateRequest. Create generates
        ' and persists the key immediately.
        myNewPrivateKey.MachineContext = True
        ' Using this provider is mandatory to be installed to sign SHA256 files
        myNewPrivateKey.ProviderName = "Microsoft Software Key Storage Provider"
        myNewPrivateKey.Create()
        Write(My.Resources.Debug_PrivateKeyCreated, Severity.Debug)
        Return myNewPrivateKey
    End Function

    ''' <summary>
    ''' Create a certificate request
    ''' </summary>
    ''' <param name="dn">The X500DistinguishedName object</param>
    ''' <param name="enhancedKeyUsage">The EnchancedKeyUsage object</param>
    ''' <param name="hashAlgo">The HashAlgo object</param>
    ''' <param name="lifetime">The certificate expiration in years</param>
    ''' <param name="keyLength">Specifies the length, in bits, of the public or private key.</param>
    ''' <returns>The Certificate Request object</returns>
    Private Shared Function GetCertificateRequest(ByRef dn As CX500DistinguishedName, ByRef enhancedKeyUsage As CX509ExtensionEnhancedKeyUsage, ByRef hashAlgo As CObjectId, ByVal lifetime As Integer, ByVal keyLength As Integer) As CX509CertificateRequestCertificate
        Write($"Get cert request ({lifetime} years, {keyLength} bits)", Severity.Debug)
        Dim cert As CX509CertificateRequestCertificate = New CX509CertificateRequestCertificate
        ' Ties the request to a newly created machine key. The empty string leaves the template
        ' name unset.
        cert.InitializeFromPrivateKey(X509CertificateEnrollmentContext.ContextMachine, GetNewPrivateKey(keyLength), [String].Empty)
        cert.Subject = dn
        ' Using the same name for subject and issuer makes the certificate self-signed, and makes
        ' IsSelfSigned return True for it later.
        cert.Issuer = dn
        ' Validity starts now in UTC and ends lifetime calendar years later, so a lifetime of 5
        ' gives a five-year certificate.
        Dim myTime As DateTime = DateTime.Now.ToUniversalTime()
        cert.NotBefore = myTime
        cert.NotAfter = myTime.AddYears(lifetime)
        cert.X509Extensions.Add(CType(enhancedKeyUsage, CX509Extension)) ' Add the EKU Extension.
        cert.HashAlgorithm = hashAlgo
        ' Encode must run after every property and extension is set, because the enrollment object
        ' consumes the encoded request.
        cert.Encode()

        Return cert
    End Function


    ''' <summary>
    ''' Install a certificate into a local store
    ''' </summary>
    ''' <param name="certFile">The certificate file to import</param>
    ''' <param name="store">The Windows certificate store in which to store the certificate</param>
    Private Shared Sub InstallCertificate(ByVal certFile As String, ByVal store As StoreName)
        ' The file is loaded first. A load failure is thrown to the caller, while a failure adding
        ' to the store is only logged by the other overload.
        InstallCertificate(New X509Certificate2(certFile), store)
    End Sub

    ''' <summary>
    ''' Install a certificate into a local store
    ''' </summary>
    ''' <param name="certificate">The certificate to import</param>
    ''' <param name="store">The Windows certificate store in which to store the certificate</param>
    Public Shared Sub InstallCertificate(ByVal certificate As X509Certificate2, ByVal store As StoreName)
        ' Writes to the LocalMachine store of the given name. An error is logged and swallowed, so
        ' callers such as ImportCertificateIntoWsus still log success.
        Try
            ' import the certificate in a writable trusted store
            Using container As New X509Store(store, StoreLocation.LocalMachine)
                container.Open(OpenFlags.ReadWrite)
                container.Add(certificate)
                container.Close()
            End Using

        Catch ex As Exception
            Write(My.Resources.Err_IntallCert & ex.Message, Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Test if a certificate has a code signing property
    ''' </summary>
    ''' <param name="certificate">The certificate to test</param>
    ''' <returns>Returns True if the certificate has a code signing property, False if not</returns>
    Public Shared Function IsCodeSigning(ByRef certificate As X509Certificate2) As Boolean
        ' Walks every extension and, for each enhanced key usage extension, every usage OID,
        ' returning True on the first code signing value. A certificate without such an extension
        ' returns False. The check uses the exact runtime type of each extension.
        Dim ext As X509ExtensionEnumerator = certificate.Extensions.GetEnumerator
        While ext.MoveNext()
            Dim extension As X509Extension = ext.Current
            If (extension.GetType() Is GetType(X509EnhancedKeyUsageExtension)) Then
                Dim usages As OidEnumerator = (CType(extension, X509EnhancedKeyUsageExtension).EnhancedKeyUsages.GetEnumerator)
                While usages.MoveNext
                    If usages.Current.Value = "1.3.6.1.5.5.7.3.3" Then
                        Return True
                    End If
                End While
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns False both when the certificate is not self-signed and when the file cannot be
    ''' loaded, so callers cannot tell the two cases apart.
    ''' </summary>
    Public Shared Function IsSelfSigned(ByVal certFilePath As String) As Boolean
        Try
            Return IsSelfSigned(New X509Certificate2(certFilePath))
        Catch ex As Exception
            Write(My.Resources.Err_IsSelfSigned & ex.Message, Severity.Errors)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Test if a certificate is self-signed.
    ''' </summary>
    ''' <param name="certificate">The certificate to test</param>
    Public Shared Function IsSelfSigned(ByVal certificate As X509Certificate2) As Boolean
        Try
            ' Only the subject and issuer name strings are compared, ignoring case, and no
            ' signature is checked. For example, subject CN=Signer with issuer cn=signer returns
            ' True.
            Return (String.Compare(certificate.SubjectName.Name, certificate.IssuerName.Name, ignoreCase:=True) = 0)
        Catch ex As Exception
            Write(My.Resources.Err_IsSelfSigned & ex.Message, Severity.Errors)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Test if a certificate is found in a Windows store
    ''' </summary>
    ''' <param name="certificate">The certificate to test</param>
    ''' <param name="store">The Windows certificate store in which to search for the certificate</param>
    ''' <returns>Returns True if the certificate is found, False if not</returns>
    Public Shared Function IsInCertStore(ByVal certificate As X509Certificate2, ByVal store As StoreName) As Boolean
        ' Tests membership with Contains on the opened store's certificates. An error opening the
        ' store is logged and reported as not found.
        Dim certFound As Boolean = False

        Try
            ' check if the certificate is found in the Windows store
            Dim container As New X509Store(store, StoreLocation.LocalMachine)
            container.Open(OpenFlags.ReadWrite)
            certFound = container.Certificates.Contains(certificate)
            container.Close()

        Catch ex As Exception
            Write($"An error occurred while searching for a certificate in the Windows Certificate Store: {ex.Message}", Severity.Errors)
        End Try

        Return certFound
    End Function

    ''' <summary>
    ''' Test if a certificate is valid using the client Trusted Root Certificates Store to check the whole chain 
    ''' </summary>
    ''' <param name="certificate">The certificate to test</param>
    ''' <returns>The list of errors encountered during the validation</returns>
    Public Shared Function GetCertificateValidationErrors(ByVal certificate As X509Certificate2) As List(Of String)
        ' Returns an empty list when the chain builds. Otherwise it adds one line per chain
        ' element: the subject followed by ": status : information" for each of that element's
        ' statuses, so an element with two problems yields its subject plus two such pairs.
        Dim errors As New List(Of String)

        ' verify the certificate with checkRevocation = True
        Dim chain As New X509Chain(True)
        ' The True argument is X509Chain's useMachineContext, so the chain is built against the
        ' local machine stores.
        If Not chain.Build(certificate) Then
            Dim chainElement As X509ChainElement
            For Each chainElement In chain.ChainElements
                Dim err As String = chainElement.Certificate.Subject
                Dim status As X509ChainStatus
                For Each status In chainElement.ChainElementStatus
                    err &= $": {status.Status} : {status.StatusInformation}"
                Next
                errors.Add(err)
            Next
        End If

        Return errors
    End Function

    ''' <summary>
    ''' Get the certificate from a signed PE file
    ''' </summary>
    ''' <param name="filePath">The PE File path</param>
    ''' <returns>the certificate</returns>
    Public Shared Function GetCertificateFromSignedFile(ByVal filePath As String) As X509Certificate
        ' Reads the signer certificate embedded in the file's signature. Exceptions from an
        ' unsigned or unreadable file reach the caller.
        Return X509Certificate.CreateFromSignedFile(filePath)
    End Function

    ''' <summary>
    ''' Get a file timestamped signing time
    ''' </summary>
    ''' <param name="filename">The filename</param>
    ''' <returns>The signing time (UTC)</returns>
    Public Shared Function GetSigningTime(ByVal filename As String) As Date
        ' Opens the file's embedded signature with CryptQueryObject, reads the encoded PKCS #7
        ' message and decodes it with SignedCms. It returns the signing time from the first
        ' countersignature that carries one, and throws InvalidOperationException on any API
        ' failure or when no such time exists.
        Dim dwMsgAndCertEncodingType, dwContentType, dwFormatType As Integer
        Dim hStore As IntPtr = IntPtr.Zero
        Dim hMsg As IntPtr = IntPtr.Zero
        Dim pvContext As IntPtr = IntPtr.Zero
        ' The file name is copied to unmanaged memory for the native call and freed in the Finally
        ' block.
        Dim pFileName As IntPtr = Marshal.StringToHGlobalUni(filename)
        Try
            If Not WinCrypt.CryptQueryObject(1, pFileName, 1792,
                14, 0, dwMsgAndCertEncodingType, dwContentType,
                dwFormatType, hStore, hMsg, pvContext) Then
                Throw New InvalidOperationException($"CryptQueryObject: Error {Marshal.GetLastWin32Error}")
            End If

            ' Pass Nothing to get the size of the encoded message.
            Dim bLen As Integer = 0
            ' This first call, with a null buffer, only reports the required size in bLen. The
            ' second call fills the buffer.
            If Not WinCrypt.CryptMsgGetParam(hMsg, 29, 0, IntPtr.Zero, bLen) Then
                Throw New InvalidOperationException($"Error while getting the size of the encoded message: {Marshal.GetLastWin32Error}")
            End If
            ' Allocate memory for the encoded message.
            Dim pbEncodedMessage(bLen) As Byte
            ' Get the encoded message (PKCS7).
            If Not WinCrypt.CryptMsgGetParam(hMsg, 29, 0, pbEncodedMessage, bLen) Then
                Throw New InvalidOperationException($"Error while getting the encoded message: {Marshal.GetLastWin32Error}")
            End If

            Dim msg As SignedCms = New SignedCms
            msg.Decode(pbEncodedMessage)

            For Each signerInfo As Pkcs.SignerInfo In msg.SignerInfos
                For Each unsigned As CryptographicAttributeObject In signerInfo.UnsignedAttributes
                    ' countersignature OID
                    If unsigned.Oid.Value = "1.2.840.113549.1.9.6" Then
                        ' The timestamp is a countersignature, so its signing time is read from
                        ' the countersigner's signed attributes rather than the main signer's.
                        For Each counterSigner As Pkcs.SignerInfo In signerInfo.CounterSignerInfos
                            For Each signedAttr As CryptographicAttributeObject In counterSigner.SignedAttributes

                                ' signing time
                                If signedAttr.Oid.Value = "1.2.840.113549.1.9.5" Then
                                    ' The first matching value is returned; later signers and
                                    ' countersignatures are not inspected.
                                    Return CType(signedAttr.Values(0), Pkcs9SigningTime).SigningTime
                                End If

                            Next
                        Next
                    End If
                Next
            Next

            ' Reached when the file is signed but carries no countersignature with a signing time.
            Throw New InvalidOperationException("Signing time attribute not found.")
        Finally
            ' Runs on return and on throw alike, releasing the name buffer and closing the message
            ' and store handles that CryptQueryObject opened.
            Marshal.FreeHGlobal(pFileName)
            If hMsg <> IntPtr.Zero Then
                WinCrypt.CryptMsgClose(hMsg)
            End If
            If hStore <> IntPtr.Zero Then
                WinCrypt.CertCloseStore(hStore, 0)
            End If
        End Try
    End Function

#End Region

#Region "Registry"

    Public Shared Sub TestWsusCertService()
        Try
            ' WSusCertServer Service
            ' Query WMI to get Service Object
            Dim strQuery As String = "SELECT * from Win32_Service WHERE Name = 'WSusCertServer'"
            Dim objCollection As ManagementObjectSearcher = New ManagementObjectSearcher(strQuery)
            Dim objResults As ManagementObjectCollection = objCollection.Get()
            For Each service As ManagementObject In objResults
                ' Only a Disabled service is changed, and only to Manual. A service already set to
                ' Automatic or Manual is left alone, and if no service of that name exists the
                ' loop does nothing.
                If (Convert.ToString(service.GetPropertyValue("StartMode")) = "Disabled") Then
                    Dim objAdoptPermissionsInParam As ManagementBaseObject = service.GetMethodParameters("ChangeStartMode")
                    objAdoptPermissionsInParam("StartMode") = "Manual"
                    ' Execute the method 
                    Dim objActualAdoptPermissionsOutParam As ManagementBaseObject = service.InvokeMethod("ChangeStartMode", objAdoptPermissionsInParam, Nothing)
                    Dim result As Integer = Convert.ToInt32(objActualAdoptPermissionsOutParam("returnValue"))
                    ' A nonzero WMI return value is thrown so that the Catch below logs it like
                    ' any other failure. It never reaches the caller.
                    If result <> 0 Then
                        Throw New InvalidOperationException("ChangeStartMode method error code " & result)
                    End If
                End If
            Next
        Catch ex As Exception
            Write(My.Resources.Err_ValidateWsusCertServer & ex.Message, Severity.Errors)
        End Try
    End Sub

    Private Shared Sub TestAllowSelfSigned()
        Dim baseKey As String = "SOFTWARE\Microsoft\Update Services\Server\Setup"
        Dim valueName As String = "EnableSelfSignedCertificates"
        ' WriteRegistryDWordValue swallows errors, so this step never reports a failure to
        ' SetSigningCertificateDefault.
        WriteRegistryDWordValue(baseKey, valueName, 1)
    End Sub

#End Region


#End Region

#Region "Certificate"

    ''' <summary>
    ''' Verify applies the default chain policy. Only when it fails are the per-element errors from
    ''' GetCertificateValidationErrors added, so a valid certificate gets nothing added to Errors
    ''' here.
    ''' </summary>
    Public Shared Function VerifyCertificate(ByVal cert As X509Certificate2) As CertificateVerificationResult

        Dim result As New CertificateVerificationResult

        If Not cert.Verify() Then
            result.IsValid = False
            result.Errors.AddRange(GetCertificateValidationErrors(cert))
        Else
            result.IsValid = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Values are distinct powers of two so CheckCertificateValidity can OR several reasons
    ''' together; for example, Expired Or Not_For_Code_Signing = &amp;H18. Test a flag with And
    ''' rather than equality. Missing and Unknown are only ever assigned alone in this class.
    ''' </summary>
    <Flags>
    Public Enum CertVerificationFailedReasons
        None = 0
        No_Private_Key = &H1
        Weak_Private_Key = &H2
        Not_Yet_Valid = &H4
        Expired = &H8
        Not_For_Code_Signing = &H10
        Near_Expiration = &H20
        Missing = &H40
        Unknown = &H80
    End Enum

#End Region

#Region "Registry"

    Private Shared Sub WriteRegistryDWordValue(ByVal baseKey As String, ByVal valueName As String, ByVal data As Integer)
        Try
            Using hklm As RegistryKey = Registry.LocalMachine
                ' CreateSubKey opens the HKLM key, or creates it if missing. Any failure, such as
                ' lacking rights, is silently ignored.
                Using regkey As RegistryKey = hklm.CreateSubKey(baseKey)
                    regkey.SetValue(valueName, data, RegistryValueKind.[DWord])
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private Shared Function GetRegistryValueAsInteger(ByVal keyName As String, ByVal valueName As String, ByVal defaultData As Integer) As Integer
        Try
            Using hklm As RegistryKey = Registry.LocalMachine
                Using regkey As RegistryKey = hklm.OpenSubKey(keyName, writable:=False)
                    ' A missing key makes OpenSubKey return Nothing, which throws here and falls
                    ' to the Catch. So a missing key, a missing value and non-numeric data all
                    ' yield defaultData.
                    Return CInt(regkey.GetValue(valueName, defaultData))
                End Using
            End Using
        Catch
        End Try
        Return defaultData
    End Function

#End Region

End Class
