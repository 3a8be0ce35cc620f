' Returns a new retry policy for the given messaging system and throws for any unsupported target.
Imports PelbeFen

Public Class RetryPolicyFactory
    Public Shared Function GetInstance(ByVal messagingTarget As Enums.MessagingSystem) As IRetryPolicy
        Select Case messagingTarget
            Case Enums.MessagingSystem.MSTeams
                ' The Teams policy gets two durations and a count, passed by position.
                Return New MSTeamsRetryPolicy(
                  TimeSpan.FromSeconds(4),
                  TimeSpan.FromSeconds(604),
                  5
                )
            Case Enums.MessagingSystem.Slack
                ' Slack retries only while the retry count is below 4.
                Return New SlackRetryPolicy(maxRetry:=4)
            Case Else
                Throw New InvalidOperationException($"{messagingTarget} is not a valid target for {NameOf(RetryPolicyFactory)}.")
        End Select
    End Function
End Class
