''' <summary>
''' Contract for sending a message and for starting or stopping monitoring.
''' </summary>
Public Interface INotificationSender
    Sub Send(ByVal message As String)
    Sub StartMonitoring()
    Sub StopMonitoring()
End Interface
