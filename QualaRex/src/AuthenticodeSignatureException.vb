''' <summary>
''' Thrown when a file cannot be given an Authenticode signature as required, e.g. when the
''' enforced timestamp is missing.
''' </summary>
Public Class AuthenticodeSignatureException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
