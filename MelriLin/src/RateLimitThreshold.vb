''' <summary>
''' Immutable pairing of a time window and the most requests allowed within it, such as 60 requests
''' per 30 seconds. Values are stored exactly as given, with no checks.
''' </summary>
Public Class RateLimitThreshold
    Private _MaxAllowedRequests As Integer
    Private _Period As TimeSpan

    Public Sub New(ByVal period As TimeSpan, ByVal maxAllowedRequests As Integer)
        _Period = period
        _MaxAllowedRequests = maxAllowedRequests
    End Sub

    Public ReadOnly Property MaxAllowedRequests As Integer
        Get
            Return _MaxAllowedRequests
        End Get
    End Property

    Public ReadOnly Property Period As TimeSpan
        Get
            Return _Period
        End Get
    End Property
End Class
