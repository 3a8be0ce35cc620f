Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' A listener on a free port of this machine that stands in for Graph: each request is answered with the JSON that the
''' test's function gives for it (the function may set the status code first). Disposing it stops the listener.
''' </summary>
Friend NotInheritable Class LoopbackGraph
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _serving As Task

    ''' <summary>The listener's address, http://127.0.0.1:PORT, without a closing slash.</summary>
    Friend ReadOnly Property Url As String

    Friend Sub New(respond As Func(Of HttpListenerContext, String))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}"
        probe.Stop()
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        _serving = Task.Run(
            Async Function()
                While _listener.IsListening
                    Dim context As HttpListenerContext
                    Try
                        context = Await _listener.GetContextAsync()
                    Catch
                        Return
                    End Try
                    Dim bytes = Encoding.UTF8.GetBytes(respond(context))
                    context.Response.ContentType = "application/json"
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    context.Response.Close()
                End While
            End Function)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
        _serving.Wait()
    End Sub

End Class
