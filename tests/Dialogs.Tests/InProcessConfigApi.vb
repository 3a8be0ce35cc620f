Imports System.Net
Imports System.Net.Sockets
Imports AlroRex.ConfigApi.Server
Imports AlroRex.Factories
Imports velveren.Logger

''' <summary>The service's log factory for tests: every logger writes with the default configuration.</summary>
Friend NotInheritable Class TestLoggerFactory
    Implements ILoggerFactory

    Public Function CreateInstance(param As String) As VelverenLogger Implements ILoggerFactory.CreateInstance
        Return New VelverenLogger(param, Function() New VelverenLoggerConfiguration())
    End Function
End Class

''' <summary>
''' The service's Config API served in-process from the given controllers and services, on a free port that is the
''' service's machine-wide Config API port (where the program's clients find it) until this is disposed.
''' </summary>
Friend NotInheritable Class InProcessConfigApi
    Implements IDisposable

    Private Const ServiceKey As String = "SOFTWARE\RallaTix Publishing Service"
    Private ReadOnly _server As ConfigApiBackgroundService
    Private ReadOnly _previousPort As Object

    Public Sub New(services As IServiceProvider)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServiceKey)
            _previousPort = key.GetValue("ConfigApiPort")
            key.SetValue("ConfigApiPort", port.ToString())
        End Using
        _server = New ConfigApiBackgroundService(services, CType(services.GetService(GetType(ILoggerFactory)), ILoggerFactory))
        _server.StartAsync(Threading.CancellationToken.None).GetAwaiter().GetResult()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.StopAsync(Threading.CancellationToken.None).GetAwaiter().GetResult()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServiceKey)
            If _previousPort Is Nothing Then
                key.DeleteValue("ConfigApiPort", False)
            Else
                key.SetValue("ConfigApiPort", _previousPort)
            End If
        End Using
    End Sub
End Class
