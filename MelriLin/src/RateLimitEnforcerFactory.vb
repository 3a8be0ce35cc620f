' Chooses a rate-limit enforcer for the messaging system fixed at construction. Teams gets a list
' of period and limit thresholds, and Slack gets a fixed-interval enforcer.
Imports PelbeFen

Public Class RateLimitEnforcerFactory
    Private _messagingTarget As Enums.MessagingSystem

    Public Sub New(ByVal messagingTarget As Enums.MessagingSystem)
        _messagingTarget = messagingTarget
    End Sub

    Public Function GetInstance() As IRateLimitEnforcer
        Select Case _messagingTarget
            Case Enums.MessagingSystem.MSTeams
                ' Each call builds a new enforcer with its own threshold list, so instances share
                ' no send history. The limits run from 4 requests per second up to 1800 per day.
                Return New MSTeamsRateLimitEnforcer(New List(Of RateLimitThreshold) From {
                    New RateLimitThreshold(TimeSpan.FromSeconds(1), 4),
                    New RateLimitThreshold(TimeSpan.FromSeconds(30), 60),
                    New RateLimitThreshold(TimeSpan.FromSeconds(3600), 100),
                    New RateLimitThreshold(TimeSpan.FromSeconds(7200), 150),
                    New RateLimitThreshold(TimeSpan.FromSeconds(86400), 1800)
                })
            Case Enums.MessagingSystem.Slack
                Return New SlackRateLimitEnforcer()
            Case Else
                ' Any other enum value fails when GetInstance is called, not when the factory is
                ' constructed.
                Throw New InvalidOperationException($"{_messagingTarget} is not a valid target for {NameOf(RateLimitEnforcerFactory)}.")
        End Select
    End Function
End Class
