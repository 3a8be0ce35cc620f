' Keeps download sources unique by domain and protocol and records each one's last HTTP status.
' The defaults appear only after ClearExceptDefaults, because the constructor leaves the list
' empty.
Namespace NorviNor
Friend Class WebDownloadCollection

    Public Sub New()
        MyBase.New()
    End Sub

    Private ReadOnly Property InternalItems() As List(Of WebDownload) = New List(Of WebDownload)

    Private Sub AddDefaultDomains()
        AddUniqueItems(New WebDownload("Fabrikam Updates", New Uri("https://fabrikam.example")))
        AddUniqueItems(New WebDownload("Digicert", New Uri("http://timestamp.digicert.com")))
        AddUniqueItems(New WebDownload("Digicert", New Uri("http://ocsp.digicert.com")))
    End Sub

    Friend Sub AddUniqueItems(ByVal item As WebDownload)
        ' Contains uses WebDownload's IEquatable Equals, so a second entry with the same host and
        ' protocol is dropped even if its vendor name differs.
        If Not Me.InternalItems.Contains(item) Then
            Me.InternalItems.Add(item)
        End If
    End Sub

    Friend Sub ClearExceptDefaults()
        Me.InternalItems.Clear()
        Me.AddDefaultDomains()
    End Sub

    Friend Function GetItems() As List(Of WebDownload)
        Return Me.InternalItems
    End Function

    Friend Sub UpdateHttpStatus(uri As Uri, newStatusCode As Integer)
        ' The probe carries only host and protocol, which is all that Equals compares. Only the
        ' first match is updated, and an unknown URI is silently ignored.
        Dim newItem As New WebDownload("", uri)
        For Each item In Me.InternalItems
            If item.Equals(newItem) Then
                item.LastHttpStatusCode = newStatusCode
                Exit Sub
            End If
        Next
    End Sub

End Class
End Namespace
