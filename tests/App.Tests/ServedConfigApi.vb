Imports System.IO
Imports System.Threading
Imports AlroRex.ConfigApi.Controllers
Imports AlroRex.Events
Imports AlroRex.Factories
Imports AlroRex.Repositories
Imports AlroRex.Services
Imports AlroRex.Services.Interfaces
Imports Microsoft.Extensions.DependencyInjection
Imports TallaLin.Interfaces

''' <summary>
''' The service's Config API served in-process (Dialogs.Tests' InProcessConfigApi), with its settings over a file in a
''' temporary folder. It holds the service's machine-wide Config API port while it runs: its tests share the collection
''' "Config API port".
''' </summary>
Friend NotInheritable Class ServedConfigApi
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "App.Tests." & Guid.NewGuid().ToString("N"))
    Public ReadOnly Events As New EventAggregator()
    Private ReadOnly _api As InProcessConfigApi

    Public ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Folder, "Settings.xml")
        End Get
    End Property

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim loggers As ILoggerFactory = New TestLoggerFactory()
        Dim registry As IRegistry = New TallaLin.Implementations.Registry("SOFTWARE\App.Tests")
        Dim serviceSettings As New CoreSettingsService(New XmlCoreSettingsRepository(SettingsFile, "test-private-key", "test-salt-value", "0123456789abcdef"), Events, loggers, registry)
        _api = New InProcessConfigApi(New ServiceCollection() _
            .AddSingleton(loggers) _
            .AddSingleton(registry) _
            .AddSingleton(Of IEventAggregator)(Events) _
            .AddSingleton(New CancellationTokenSource()) _
            .AddSingleton(Of ICoreSettingsService)(serviceSettings) _
            .AddTransient(Of HeartbeatController)() _
            .AddTransient(Function(sp) New CoreSettingsController(serviceSettings, Nothing, Nothing, Events, loggers, New CancellationTokenSource())) _
            .AddTransient(Function(sp) New ServiceActionController(registry, Nothing, Nothing, Nothing, Events, loggers, New CancellationTokenSource(), Nothing)) _
            .BuildServiceProvider())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _api.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
