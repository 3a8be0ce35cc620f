' Starts the settings application: builds a generic host from two service-registration calls, runs
' it on a background thread, resolves the form and startup services from it, then runs the form's
' message loop.
Imports System.ServiceProcess
Imports TordeNia
Imports CalteVan
Imports CalteVan.Services
Imports AlroRex
Imports TorriLor
Imports VellaRix
Imports SoltaTo
Imports TallaLin
Imports SelviNo
Imports IxnoVik
Imports PelbeFen
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting


Namespace ObmeRen
Friend Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Only one WPF application object may exist per process, so one is created only when none
        ' is present.
        If System.Windows.Application.Current Is Nothing Then
            Dim muiApp As New WpfApp()
            muiApp.InitializeComponent()
        End If

        Dim host As IHost = CreateHostBuilder().Build()

        ' host.Run blocks until shutdown, so it runs off the UI thread.
        Dim t As New Threading.Thread(AddressOf host.Run)
        t.Start()

        Dim form As FrmSettings = host.Services.GetRequiredService(Of FrmSettings)
        Dim certValidationManager As ICertificateValidationManager = host.Services.GetRequiredService(Of ICertificateValidationManager)
        Dim bootstrapper As IWpfBootstrapper = host.Services.GetRequiredService(Of IWpfBootstrapper)()
        ' Both run before Application.Run, so they take effect before the form loads.
        bootstrapper.EnsureInitialized()
        certValidationManager.ConfigureCertPinning()
        Application.Run(form)

        ' Stopping the host lets the background thread's Run call return.
        host.StopAsync().GetAwaiter().GetResult()

    End Sub

    Private Function CreateHostBuilder() As IHostBuilder
        Return Host.CreateDefaultBuilder() _
            .ConfigureServices(Sub(context, services)
                                   DependencyInjectionConfig.ConfigureUiServices(services)
                                   FormDependencyInjectionConfig.RegisterFormServices(services)
                               End Sub)
    End Function

End Module
End Namespace
