Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports AlroRex.ConfigApi.Client.Interfaces
Imports AlroRex.ConfigApi.DTOs
Imports AlroRex.ConfigApi.Controllers
Imports AlroRex.Events
Imports AlroRex.Factories
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports ObmeRen
Imports SelviNo

''' <summary>
''' ObmeRen's certificate options, as the settings' "Create self-signed certificate" opens them: the values picked in the
''' dialog go through the program's own certificate client (ConfigureUiServices) to the service's Config API served
''' in-process, which creates the certificate and makes it the WSUS (stand-in) signing certificate. Sets the service's
''' machine-wide Config API port while it runs; the certificates it trusts and holds are removed from Mono's stores again.
''' </summary>
Public Class CertificateDialogTests

    Private Shared Function ServeCertificates() As InProcessConfigApi
        Dim loggers As ILoggerFactory = New TestLoggerFactory()
        Return New InProcessConfigApi(New ServiceCollection() _
            .AddSingleton(loggers) _
            .AddSingleton(Of TallaLin.Interfaces.IRegistry)(New TallaLin.Implementations.Registry("SOFTWARE\Dialogs.Tests")) _
            .AddSingleton(Of IEventAggregator)(New EventAggregator()) _
            .AddSingleton(New CancellationTokenSource()) _
            .AddTransient(Of HeartbeatController)() _
            .AddTransient(Of CertificateController)() _
            .BuildServiceProvider())
    End Function

    ''' <summary>The program's own certificate client, as its settings program registers it.</summary>
    Private Shared Function NewCertificateClient() As ICertificateClient
        ' Not disposed: as in the program, the host outlives the dialog, and its logger factory hooks the libraries'
        ' shared logs to it for the tests that follow.
        Dim ui = Host.CreateDefaultBuilder().ConfigureServices(Sub(context, s) DependencyInjectionConfig.ConfigureUiServices(s)).Build()
        Return ui.Services.GetRequiredService(Of ICertificateClient)()
    End Function

    ''' <summary>Removes the WSUS stand-in's folder and the given certificates from the machine stores that creating, trusting and holding them fill.</summary>
    Private Shared Sub CleanUp(wsusFolder As String, thumbprints As IEnumerable(Of String))
        Environment.SetEnvironmentVariable("WsusStandInFolder", Nothing)
        If Directory.Exists(wsusFolder) Then Directory.Delete(wsusFolder, True)
        For Each name In {"My", "Root", "TrustedPublisher", "WSUS"}
            Using store As New X509Store(name, StoreLocation.LocalMachine)
                store.Open(OpenFlags.ReadWrite)
                For Each cert In store.Certificates.Cast(Of X509Certificate2).ToList()
                    If thumbprints.Contains(cert.Thumbprint) Then store.Remove(cert)
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CertificateOptionsBuildASelfSignedCertificateThatTheServiceHolds()
        Dim wsusFolder = Path.Combine(Path.GetTempPath(), "Dialogs.Tests." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("WsusStandInFolder", wsusFolder)
        Dim server = ServeCertificates()
        Dim thumbprint As String = Nothing
        Try
            Dim certificateClient = NewCertificateClient()
            Assert.Null(certificateClient.GetWsusCodeSigningCertificateAsync().GetAwaiter().GetResult())

            ' The dialog is Friend to the program: it is made and read through its own type.
            Dim formType = GetType(FrmAppRetentionSettings).Assembly.GetType("ObmeRen.FrmCertOptions", True)
            Dim value = Function(form As Form, name As String) formType.GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
            Dim subject As String, years As Integer, keyLength As Integer
            Using frm = CType(Activator.CreateInstance(formType), Form)
                frm.Show()
                Find(Of TextBox)(frm, "TxtBxSubject").Text = "Dialogs Test Publisher"
                Find(Of NumericUpDown)(frm, "nupYears").Value = 3
                Find(Of NumericUpDown)(frm, "nupKeyLength").Value = 3072
                Find(Of Button)(frm, "btnGenerateCert").PerformClick()

                Assert.Equal(DialogResult.OK, frm.DialogResult)
                subject = CStr(value(frm, "Subject"))
                years = CInt(value(frm, "Years"))
                keyLength = CInt(value(frm, "KeyLength"))
            End Using

            ' What the opener hands on: the subject doubles as the friendly name.
            Dim result = certificateClient.CreateSelfSignedCertificateAsync(subject, subject, years, keyLength).GetAwaiter().GetResult()
            Assert.True(result.Success, result.ErrorDetails)

            Dim held = certificateClient.GetWsusCodeSigningCertificateAsync().GetAwaiter().GetResult()
            Assert.NotNull(held)
            thumbprint = held.Thumbprint
            Assert.Equal("CN=Dialogs Test Publisher", held.Subject)
            Assert.Equal(held.Subject, held.Issuer)
            Assert.InRange((held.NotAfter - held.NotBefore).TotalDays, 3 * 365 - 2, 3 * 366 + 2)
            Assert.True(held.IsInTrustedPublisher)
        Finally
            server.Dispose()
            CleanUp(wsusFolder, {thumbprint})
        End Try
    End Sub

    ''' <summary>
    ''' The settings' import of a signing certificate: a PFX and its password go through the program's own certificate
    ''' client to the service, which makes it the WSUS (stand-in) signing certificate and trusts it; with a wrong
    ''' password the validity check refuses it. Data/Import.pfx was made here with openssl (RSA 2048, code signing,
    ''' self-signed, 100 years, password "import-pw", -legacy: Mono reads no AES-encrypted PFX).
    ''' </summary>
    <Fact>
    Public Sub ImportedPfxBecomesTheWsusSigningCertificate()
        Dim wsusFolder = Path.Combine(Path.GetTempPath(), "Dialogs.Tests." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("WsusStandInFolder", wsusFolder)
        Dim server = ServeCertificates()
        Dim pfx = File.ReadAllBytes(Path.Combine(Path.GetDirectoryName(SourceFile()), "Data", "Import.pfx"))
        Dim thumbprint = New X509Certificate2(pfx, "import-pw").Thumbprint
        Try
            Dim certificateClient = NewCertificateClient()
            Dim import = Function(password As String) certificateClient.ImportCertificateIntoWsusAsync(Convert.ToBase64String(pfx), password, "Import.pfx").GetAwaiter().GetResult()
            Dim refused = import("wrong")
            Assert.Equal({"Certificate validation failed", "Unknown"}, {refused.Message, refused.ValidationMessage})
            Assert.Null(certificateClient.GetWsusCodeSigningCertificateAsync().GetAwaiter().GetResult())

            Dim result = import("import-pw")
            Assert.True(result.Success, result.ErrorDetails)
            Dim held = certificateClient.GetWsusCodeSigningCertificateAsync().GetAwaiter().GetResult()
            Assert.Equal(thumbprint, held.Thumbprint)
            Assert.True(held.IsInTrustedPublisher)
        Finally
            server.Dispose()
            CleanUp(wsusFolder, {thumbprint})
        End Try
    End Sub

    Private Shared Function SourceFile(<Runtime.CompilerServices.CallerFilePath> Optional path As String = Nothing) As String
        Return path
    End Function

    ''' <summary>
    ''' The settings' export of the WSUS signing certificate, after the service has created it (self-signed, then the
    ''' default one): the certificate the service holds is found in the machine's WSUS store and saved as a .cer with
    ''' its thumbprint, and the default one has replaced the self-signed one there.
    ''' </summary>
    <Fact>
    Public Sub CertificateTheServiceCreatesIsExportedFromTheWsusStore()
        Const SetupKey = "SOFTWARE\Microsoft\Update Services\Server\Setup"
        Dim previousSetting = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\" & SetupKey, "EnableSelfSignedCertificates", Nothing)
        Dim wsusFolder = Path.Combine(Path.GetTempPath(), "Dialogs.Tests." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("WsusStandInFolder", wsusFolder)
        Dim server = ServeCertificates()
        Dim thumbprints As New List(Of String)
        Try
            Dim certificateClient = NewCertificateClient()
            Dim export = Function(thumbprint As String) certificateClient.ExportCertificateAsync(
                New CertificateExportRequestDto With {.Thumbprint = thumbprint, .StoreName = "WSUS"}).GetAwaiter().GetResult()
            For Each create In {Function() certificateClient.CreateSelfSignedCertificateAsync("Dialogs Export Test", "Dialogs Export Test", 1, 2048),
                                Function() certificateClient.CreateDefaultWsusCertificateAsync()}
                Dim created = create().GetAwaiter().GetResult()
                Assert.True(created.Success, created.ErrorDetails)
                Dim held = certificateClient.GetWsusCodeSigningCertificateAsync().GetAwaiter().GetResult()
                thumbprints.Add(held.Thumbprint)

                Dim result = export(held.Thumbprint)
                Assert.True(result.Success, result.ErrorMessage)
                Dim cer = Path.Combine(wsusFolder, result.FileName)
                File.WriteAllBytes(cer, Convert.FromBase64String(result.CertificateData))
                Assert.Equal(held.Thumbprint, New X509Certificate2(cer).Thumbprint)
            Next
            Assert.NotEqual(thumbprints(0), thumbprints(1))
            Assert.False(export(thumbprints(0)).Success)
        Finally
            server.Dispose()
            CleanUp(wsusFolder, thumbprints)
            Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SetupKey)
                If previousSetting Is Nothing Then key.DeleteValue("EnableSelfSignedCertificates", False) Else key.SetValue("EnableSelfSignedCertificates", previousSetting)
            End Using
        End Try
    End Sub

End Class
