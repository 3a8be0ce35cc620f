Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports AlroRex.ConfigApi.Controllers
Imports AlroRex.ConfigApi.Server
Imports AlroRex.Events
Imports AlroRex.Factories
Imports AlroRex.Repositories
Imports AlroRex.Services
Imports AlroRex.Services.Interfaces
Imports Microsoft.Extensions.DependencyInjection
Imports TallaLin.Interfaces
Imports velveren.Logger

''' <summary>
''' The service's Config API served in-process on a free port, with its settings over a file in a temporary folder.
''' Sets the service's machine-wide Config API port while it runs and puts it back on Dispose: its tests share the
''' collection "Config API port".
''' </summary>
Friend NotInheritable Class ServedConfigApi
    Implements IDisposable

    Private Const ServiceKey As String = "SOFTWARE\RallaTix Publishing Service"

    Private NotInheritable Class TestLoggerFactory
        Implements ILoggerFactory

        Public Function CreateInstance(param As String) As VelverenLogger Implements ILoggerFactory.CreateInstance
            Return New VelverenLogger(param, Function() New VelverenLoggerConfiguration())
        End Function
    End Class

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "App.Tests." & Guid.NewGuid().ToString("N"))
    Public ReadOnly Events As New EventAggregator()
    Private ReadOnly _server As ConfigApiBackgroundService
    Private ReadOnly _previousPort As Object

    Public ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Folder, "Settings.xml")
        End Get
    End Property

    Public Shared Async Function StartAsync() As Task(Of ServedConfigApi)
        Dim api As New ServedConfigApi()
        Await api._server.StartAsync(CancellationToken.None)
        Return api
    End Function

    Private Sub New()
        Directory.CreateDirectory(Folder)
        Dim loggers As ILoggerFactory = New TestLoggerFactory()
        Dim registry As IRegistry = New TallaLin.Implementations.Registry("SOFTWARE\App.Tests")
        Dim serviceSettings As New CoreSettingsService(New XmlCoreSettingsRepository(SettingsFile, "test-private-key", "test-salt-value", "0123456789abcdef"), Events, loggers, registry)
        Dim services As IServiceProvider = New ServiceCollection() _
            .AddSingleton(loggers) _
            .AddSingleton(registry) _
            .AddSingleton(Of IEventAggregator)(Events) _
            .AddSingleton(New CancellationTokenSource()) _
            .AddSingleton(Of ICoreSettingsService)(serviceSettings) _
            .AddTransient(Of HeartbeatController)() _
            .AddTransient(Function(sp) New CoreSettingsController(serviceSettings, Nothing, Nothing, Events, loggers, New CancellationTokenSource())) _
            .AddTransient(Function(sp) New ServiceActionController(registry, Nothing, Nothing, Nothing, Events, loggers, New CancellationTokenSource(), Nothing)) _
            .BuildServiceProvider()

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServiceKey)
            _previousPort = key.GetValue("ConfigApiPort")
            key.SetValue("ConfigApiPort", port.ToString())
        End Using
        _server = New ConfigApiBackgroundService(services, loggers)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.StopAsync(CancellationToken.None).GetAwaiter().GetResult()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServiceKey)
            If _previousPort Is Nothing Then
                key.DeleteValue("ConfigApiPort", False)
            Else
                key.SetValue("ConfigApiPort", _previousPort)
            End If
        End Using
        Directory.Delete(Folder, True)
    End Sub
End Class
