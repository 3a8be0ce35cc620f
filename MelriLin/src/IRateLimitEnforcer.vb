''' <summary>
''' Records send times and returns a wait before the next send, optionally for a given time.
''' </summary>
Public Interface IRateLimitEnforcer
    Sub MessageSent()
    Sub MessageSent(ByVal time As DateTime)
    Function GetDelay() As TimeSpan
    Function GetDelay(ByVal time As DateTime) As TimeSpan
End Interface
