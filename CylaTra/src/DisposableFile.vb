''' <summary>
''' A unique file name in the temporary folder, or in the folder given; given an extension (".pfx"),
''' a name ending in it in the temporary folder. The file itself is not created: whoever writes it
''' does. Dispose deletes it when it exists.
''' </summary>
Public Class DisposableFile
    Implements IDisposable

    Public Sub New(Optional folderOrExtension As String = Nothing)
        Dim isExtension = folderOrExtension <> "" AndAlso IO.Path.GetExtension(folderOrExtension) = folderOrExtension
        FullName = IO.Path.Combine(If(isExtension OrElse String.IsNullOrEmpty(folderOrExtension), IO.Path.GetTempPath(), folderOrExtension), Guid.NewGuid().ToString() & If(isExtension, folderOrExtension, ""))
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
