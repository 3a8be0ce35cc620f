''' <summary>
''' A new empty folder in the temporary folder, or in the folder given. Dispose deletes it with
''' everything in it.
''' </summary>
Public Class DisposableFolder
    Implements IDisposable

    Public Sub New(Optional parentFolder As String = Nothing)
        FullName = IO.Path.Combine(If(String.IsNullOrEmpty(parentFolder), IO.Path.GetTempPath(), parentFolder), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(FullName)
    End Sub

    Public ReadOnly Property FullName As String

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If IO.Directory.Exists(FullName) Then
                IO.Directory.Delete(FullName, True)
            End If
        Catch
        End Try
    End Sub

End Class
