Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports AlroRex.ConfigApi.Client.Interfaces
Imports AlroRex.ConfigApi.Controllers
Imports AlroRex.Events
Imports AlroRex.Factories
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports ObmeRen
Imports SelviNo

''' <summary>
''' 011's certificate options, as the settings' "Create self-signed certificate" opens them: the values picked in the
''' dialog go through the program's own certificate client (ConfigureUiServices) to the service's Config API served
''' in-process, which creates the certificate and makes it the WSUS (stand-in) signing certificate. Sets the service's
''' machine-wide Config API port while it runs; the certificate it trusts is removed from Mono's stores again.
''' </summary>
Public Class CertificateDialogTests

    <Fact>
    Public Sub CertificateOptionsBuildASelfSignedCertificateThatTheServiceHolds()
        Dim loggers As ILoggerFactory = New TestLoggerFactory()
        Dim events As New EventAggregator()
        Dim services As IServiceProvider = New ServiceCollection() _
            .AddSingleton(loggers) _
            .AddSingleton(Of TallaLin.Interfaces.IRegistry)(New TallaLin.Implementations.Registry("SOFTWARE\Dialogs.Tests")) _
            .AddSingleton(Of IEventAggregator)(events) _
            .AddSingleton(New CancellationTokenSource()) _
            .AddTransient(Of HeartbeatController)() _
            .AddTransient(Of CertificateController)() _
            .BuildServiceProvider()

        Dim wsusFolder = Path.Combine(Path.GetTempPath(), "Dialogs.Tests." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("WsusStandInFolder", wsusFolder)
        Dim server As New InProcessConfigApi(services)
        Dim thumbprint As String = Nothing
        Try
            ' Not disposed: as in the program, the host outlives the dialog, and its logger factory hooks the libraries'
            ' shared logs to it for the tests that follow.
            Dim ui = Host.CreateDefaultBuilder().ConfigureServices(Sub(context, s) DependencyInjectionConfig.ConfigureUiServices(s)).Build()
            Dim certificateClient = ui.Services.GetRequiredService(Of ICertificateClient)()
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
            Environment.SetEnvironmentVariable("WsusStandInFolder", Nothing)
            If Directory.Exists(wsusFolder) Then Directory.Delete(wsusFolder, True)
            For Each name In {StoreName.Root, StoreName.TrustedPublisher}
                Using store As New X509Store(name, StoreLocation.LocalMachine)
                    store.Open(OpenFlags.ReadWrite)
                    For Each cert In store.Certificates.Cast(Of X509Certificate2).ToList()
                        If cert.Thumbprint = thumbprint Then store.Remove(cert)
                    Next
                End Using
            Next
        End Try
    End Sub

End Class
