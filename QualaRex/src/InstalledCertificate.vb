' Pairs a certificate with the name of the store it came from; both are fixed at construction.
Imports System.Security.Cryptography.X509Certificates

Public Class InstalledCertificate

    Private _StoreName As String = String.Empty
    Public Sub New(ByVal storeName As String, certificate As X509Certificate2)
        ' A null, empty or whitespace store name becomes "My".
        _StoreName = If(Not String.IsNullOrWhiteSpace(storeName), storeName, "My")
        _Certificate = certificate
    End Sub

    Public ReadOnly Property StoreName As String
        Get
            Return _StoreName
        End Get
    End Property

    Private _Certificate As X509Certificate2
    Public ReadOnly Property Certificate As X509Certificate2
        Get
            Return _Certificate
        End Get
    End Property

End Class
