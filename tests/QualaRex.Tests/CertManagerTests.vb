' Certificates made here go to Mono's LocalMachine stores; each test removes them again.
Public Class CertManagerTests
    Implements IDisposable

    Private ReadOnly _thumbprints As New List(Of String)

    Private Function NewCertificate(lifetime As Integer, keyLength As Integer) As X509Certificate2
        Dim cert = CertManager.CreateSelfSignedCertificate($"QualaRex Test {Guid.NewGuid()}", "QualaRex test", lifetime, keyLength)
        _thumbprints.Add(cert.Thumbprint)
        Return cert
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name In {"My", "Root", "TrustedPublisher", "WSUS"}
            Using store As New X509Store(name, StoreLocation.LocalMachine)
                store.Open(OpenFlags.ReadWrite)
                For Each cert In store.Certificates.Cast(Of X509Certificate2).ToList()
                    If _thumbprints.Contains(cert.Thumbprint) Then store.Remove(cert)
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SelfSignedCertificateIsCreatedFoundAndChosen()
        Dim cert = NewCertificate(1, 2048)

        Assert.Equal(CertManager.CertVerificationFailedReasons.None, CertManager.CheckCertificateValidity(cert))
        Assert.Equal(cert.Thumbprint, CertManager.GetCertificate(cert.Thumbprint.ToLower(), "My").Thumbprint)

        Using chooser As New FrmCertificateChooser(New List(Of InstalledCertificate) From {New InstalledCertificate(Nothing, cert)}, cert.Thumbprint, "my")
            Assert.Equal(cert.Thumbprint, chooser.SelectedCertificateThumbprint)
            Assert.Equal("My", chooser.SelectedCertificateStoreName)
        End Using
    End Sub

    <Fact>
    Public Sub SigningFailureThrowsWhetherOrNotTimestampingIsEnforced()
        Dim cert = NewCertificate(1, 2048)
        Dim script = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.ps1")
        File.WriteAllText(script, "Write-Output 1")
        Try
            ' Neither cryptui.dll nor a PowerShell engine is available here, so both signing methods fail.
            Assert.Throws(Of AuthenticodeSignatureException)(Sub() CertManager.SignTextFile(script, "http://localhost/timestamp", cert.Thumbprint, "My", True))
            Assert.Throws(Of AuthenticodeSignatureException)(Sub() CertManager.SignTextFile(script, "http://localhost/timestamp", cert.Thumbprint, "My", False))
        Finally
            File.Delete(script)
        End Try
    End Sub

    <Fact>
    Public Sub SigningWithAThumbprintMatchingNoCertificateFailsAsASigningFailure()
        Dim script = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.ps1")
        File.WriteAllText(script, "Write-Output 1")
        Try
            Dim unknown = New String("0"c, 40)
            Assert.Throws(Of AuthenticodeSignatureException)(Sub() CertManager.SignTextFile(script, "http://localhost/timestamp", unknown, "My", True))
            Assert.Throws(Of AuthenticodeSignatureException)(Sub() CertManager.SignTextFile(script, "http://localhost/timestamp", unknown, "My", False))
        Finally
            File.Delete(script)
        End Try
    End Sub

    <Fact>
    Public Sub SelfSignedCertificateBecomesWsusSigningCertificateAndIsTrusted()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Environment.SetEnvironmentVariable("WsusStandInFolder", folder)
        Try
            Dim manager As New CertManager()
            manager.GetCertificateStatus(CertManager.GetCodeSigningCertificateFromWsus())
            Assert.Equal(CertManager.CertVerificationFailedReasons.Missing, manager.CertificateStatus)

            CertManager.UseSelfSignedCertificate("QualaRex Wsus Test", "QualaRex test", 2, 2048)

            Dim wsusCert = CertManager.GetCodeSigningCertificateFromWsus()
            _thumbprints.Add(wsusCert.Thumbprint)
            Assert.Equal("CN=QualaRex Wsus Test", wsusCert.Subject)
            Assert.True(CertManager.IsInCertStore(wsusCert, StoreName.TrustedPublisher))
            Assert.True(CertManager.IsInCertStore(wsusCert, StoreName.Root))
            manager.GetCertificateStatus(wsusCert)
            Assert.Equal(CertManager.CertVerificationFailedReasons.None, manager.CertificateStatus)
        Finally
            Environment.SetEnvironmentVariable("WsusStandInFolder", Nothing)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ValidityReasonsAreCombinedAndFailuresReported()
        Dim expiredWeak = NewCertificate(0, 1024)
        Assert.Equal(CertManager.CertVerificationFailedReasons.Weak_Private_Key Or CertManager.CertVerificationFailedReasons.Expired,
                     CertManager.CheckCertificateValidity(expiredWeak))
        Dim publicOnly As New X509Certificate2(expiredWeak.RawData)
        Assert.Equal(CertManager.CertVerificationFailedReasons.No_Private_Key Or CertManager.CertVerificationFailedReasons.Expired,
                     CertManager.CheckCertificateValidity(publicOnly))
        Assert.Equal(CertManager.CertVerificationFailedReasons.Unknown,
                     CertManager.CheckCertificateValidity(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), "x"))

        Dim verification = CertManager.VerifyCertificate(publicOnly)
        Assert.False(verification.IsValid)
        Assert.Contains(verification.Errors, Function(e) e.StartsWith(publicOnly.Subject))
    End Sub

End Class
