' Describes a download source by its host and scheme, so that sources can be deduplicated and
' their last HTTP status recorded. The constructor derives DomainName and Protocol from the URI
' once. Equals then treats two instances as the same source when those two values match, ignoring
' vendor name and status. Option Compare Text makes the string Select Case in GetHttpProtocol
' case-insensitive.
Option Compare Text

Namespace NorviNor
Friend Class WebDownload
    Implements IEquatable(Of WebDownload)

    Friend Enum HttpProtocol
        Http
        Https
        Other
    End Enum

    Friend ReadOnly Property VendorName As String = String.Empty
    Friend ReadOnly Property DomainName As String = String.Empty
    Friend ReadOnly Property Protocol As HttpProtocol = HttpProtocol.Http
    Friend Property LastHttpStatusCode As Integer = 200

    Friend Sub New(vendorName As String, downloadUri As Uri)
        MyBase.New()
        Me.VendorName = vendorName
        Me.DomainName = GetDomainName(downloadUri)
        Me.Protocol = GetHttpProtocol(downloadUri)
    End Sub

    Private Function GetDomainName(downloadUri As Uri) As String
        Dim host = downloadUri.Host
        If host.StartsWith("www.", StringComparison.InvariantCultureIgnoreCase) Then host = host.Substring("www.".Length)
        Return host
    End Function

    Private Function GetHttpProtocol(downloadUri As Uri) As HttpProtocol
        Try
            Select Case downloadUri.Scheme
                Case "http"
                    Return HttpProtocol.Http
                Case "https"
                    Return HttpProtocol.Https
            End Select
        Catch ex As Exception

        End Try

        ' Reached for any scheme other than http or https, such as ftp, and also when reading the
        ' scheme throws.
        Return HttpProtocol.Other

    End Function

    Friend Function IsLocalContent() As Boolean
        ' This is a prefix test, so a host like "localhost.lan" also counts as local.
        Return Me.DomainName.StartsWith("localhost", StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Overloads Function Equals(other As WebDownload) As Boolean Implements IEquatable(Of WebDownload).Equals
        If other Is Nothing Then Return False
        Return (String.Compare(Me.DomainName, other.DomainName, True) = 0 AndAlso Me.Protocol = other.Protocol)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0} {1} {2}", Me.Protocol.ToString(), Me.DomainName, Me.LastHttpStatusCode)
    End Function

End Class
End Namespace
