''' <summary>
''' Result of a certificate verification: whether it is valid and the errors found in its chain.
''' </summary>
Public Class CertificateVerificationResult

    Public Property IsValid As Boolean

    Public Property Errors As New List(Of String)

End Class
