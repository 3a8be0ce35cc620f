''' <summary>
''' A unique file name in the temporary folder, or in the folder given. The file itself is not
''' created: whoever writes it does. Dispose deletes it when it exists.
''' </summary>
Public Class DisposableFile
    Implements IDisposable

    Public Sub New(Optional folder As String = Nothing)
        FullName = IO.Path.Combine(If(String.IsNullOrEmpty(folder), IO.Path.GetTempPath(), folder), Guid.NewGuid().ToString())
    End Sub

    Public ReadOnly Property FullName As String

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If IO.File.Exists(FullName) Then
                IO.File.Delete(FullName)
            End If
        Catch
        End Try
    End Sub

End Class
