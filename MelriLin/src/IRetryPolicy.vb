''' <summary>
''' Tracks a retry count, chooses a delay, and decides from an exception whether to retry.
''' </summary>
Public Interface IRetryPolicy
    Sub IncrementRetryCount()
    Sub ResetRetryCount()
    Function GetDelay(ByVal delay As TimeSpan?) As TimeSpan
    Function ShouldRetry(ByVal ex As Exception) As Boolean
End Interface
