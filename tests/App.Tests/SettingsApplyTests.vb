Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports AlroRex.ConfigApi.Client.Interfaces
Imports AlroRex.ConfigApi.Controllers
Imports AlroRex.ConfigApi.Server
Imports AlroRex.Events
Imports AlroRex.Factories
Imports AlroRex.Repositories
Imports AlroRex.Services
Imports AlroRex.Services.Interfaces
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Win32
Imports SelviNo
Imports TallaLin.Interfaces
Imports velveren.Logger

''' <summary>
''' What the VB settings program's Apply hands to the service: the settings its controls set go
''' through the program's own Config API clients (ConfigureUiServices, as Program.vb builds its
''' host) to the service's controllers served in-process, and the service is told to reload them.
''' Sets the service's machine-wide Config API port while it runs.
''' </summary>
Public Class SettingsApplyTests

    Private Const ServiceKey As String = "SOFTWARE\RallaTix Publishing Service"

    Private NotInheritable Class TestLoggerFactory
        Implements ILoggerFactory

        Public Function CreateInstance(param As String) As VelverenLogger Implements ILoggerFactory.CreateInstance
            Return New VelverenLogger(param, Function() New VelverenLoggerConfiguration())
        End Function
    End Class

    <Fact>
    Public Async Function ApplySavesTheFormsSettingsThroughTheProgramsClientsAndTheServiceReloadsThem() As Task
        Dim loggers As ILoggerFactory = New TestLoggerFactory()
        Dim folder = Path.Combine(Path.GetTempPath(), "App.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim settingsFile = Path.Combine(folder, "Settings.xml")
        Dim registry As IRegistry = New TallaLin.Implementations.Registry("SOFTWARE\App.Tests")
        Dim events As New EventAggregator()
        Dim serviceSettings As New CoreSettingsService(New XmlCoreSettingsRepository(settingsFile, "test-private-key", "test-salt-value", "0123456789abcdef"), events, loggers, registry)
        Dim reloads As Integer = 0
        Dim services As IServiceProvider = New ServiceCollection() _
            .AddSingleton(loggers) _
            .AddSingleton(registry) _
            .AddSingleton(Of IEventAggregator)(events) _
            .AddSingleton(New CancellationTokenSource()) _
            .AddSingleton(Of ICoreSettingsService)(serviceSettings) _
            .AddTransient(Of HeartbeatController)() _
            .AddTransient(Function(sp) New CoreSettingsController(serviceSettings, Nothing, Nothing, events, loggers, New CancellationTokenSource())) _
            .AddTransient(Function(sp) New ServiceActionController(registry, Nothing, Nothing, Nothing, events, loggers, New CancellationTokenSource(), Nothing)) _
            .BuildServiceProvider()

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim previousPort As Object
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServiceKey)
            previousPort = key.GetValue("ConfigApiPort")
            key.SetValue("ConfigApiPort", port.ToString())
        End Using
        Dim server As New ConfigApiBackgroundService(services, loggers)
        Await server.StartAsync(CancellationToken.None)
        Try
            Using events.Subscribe(Of ReloadSettingsCommand)(Sub(c) Interlocked.Increment(reloads))
                Using ui = Host.CreateDefaultBuilder().ConfigureServices(Sub(context, s) DependencyInjectionConfig.ConfigureUiServices(s)).Build()
                    Dim coreSettingsService = ui.Services.GetRequiredService(Of ICoreSettingsService)()
                    Dim serviceActionClient = ui.Services.GetRequiredService(Of IServiceActionClient)()

                    ' Load reads the settings; the General tab's boxes and the Advanced tab's proxy write into them.
                    Dim settings = coreSettingsService.GetCoreSettings()
                    settings.DisableSelfUpdate = True
                    settings.AllowPreviewBuilds = True
                    settings.UseTrialCatalog = True
                    settings.MinimumSeverity = VellaRix.Logger.Severity.Warning
                    settings.ProxyMethod = PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithAuth
                    settings.ProxyUrl = "127.0.0.1"
                    settings.ProxyPort = 3128
                    settings.ProxyLogin = "proxy-user"
                    settings.ProxyPassword = "proxy-secret"

                    ' Apply: save, then ask the service to reload.
                    coreSettingsService.SaveCoreSettings(settings)
                    Await serviceActionClient.ReloadSettings()
                    Assert.Equal(1, reloads)

                    ' What the service now reads from its file is what the form set; the password is not stored as typed.
                    Dim saved = New XmlCoreSettingsRepository(settingsFile, "test-private-key", "test-salt-value", "0123456789abcdef").GetCoreSettings()
                    Assert.True(saved.DisableSelfUpdate)
                    Assert.True(saved.AllowPreviewBuilds)
                    Assert.True(saved.UseTrialCatalog)
                    Assert.Equal(VellaRix.Logger.Severity.Warning, saved.MinimumSeverity)
                    Assert.Equal(PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithAuth, saved.ProxyMethod)
                    Assert.Equal("127.0.0.1", saved.ProxyUrl)
                    Assert.Equal(3128, saved.ProxyPort)
                    Assert.Equal("proxy-user", saved.ProxyLogin)
                    Assert.Equal("proxy-secret", saved.ProxyPassword)
                    Assert.DoesNotContain("proxy-secret", File.ReadAllText(settingsFile))

                    ' The CVE import's reload (and a later Load) reads them back through the client.
                    Dim reread = coreSettingsService.ReloadCoreSettings()
                    Assert.True(reread.UseTrialCatalog)
                    Assert.Equal(3128, reread.ProxyPort)
                    Assert.Equal("proxy-secret", reread.ProxyPassword)
                End Using
            End Using
        Finally
            server.StopAsync(CancellationToken.None).GetAwaiter().GetResult()
            Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServiceKey)
                If previousPort Is Nothing Then
                    key.DeleteValue("ConfigApiPort", False)
                Else
                    key.SetValue("ConfigApiPort", previousPort)
                End If
            End Using
            Directory.Delete(folder, True)
        End Try
    End Function
End Class
