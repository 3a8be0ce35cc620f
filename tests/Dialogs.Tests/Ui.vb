Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports AlroRex.ConfigApi.Server
Imports AlroRex.Factories
Imports velveren.Logger

' Mono's WinForms keeps one UI state per process: the dialog tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives forms under Xvfb: finds a form's controls by name and answers the message boxes that an action opens.
''' </summary>
Friend Module Ui

    Friend Function Find(Of T As Control)(form As Control, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Runs the action; each message box it opens is answered with the given result. Returns the boxes' texts.
    ''' </summary>
    Friend Function AnswerMessageBoxes(action As Action, answer As DialogResult) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                        If answered.Add(box) Then
                            Dim field = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                            texts.Add(If(field Is Nothing, box.Text, CStr(field.GetValue(box))))
                            box.DialogResult = answer
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    ''' <summary>
    ''' Pumps the message loop until the condition holds (or the time is up) and returns the condition.
    ''' </summary>
    Friend Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.UtcNow < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

End Module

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
