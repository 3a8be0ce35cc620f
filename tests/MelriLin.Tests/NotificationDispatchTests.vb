Public Class NotificationDispatchTests

    ' A webhook on 127.0.0.1 that answers the n-th request with the n-th status (the last one
    ' repeats) and hands each body over.
    Private Shared Function StartWebhook(statuses As Integer(), bodies As BlockingCollection(Of String), ByRef url As String) As HttpListener
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/hook/"
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Task.Run(Sub()
                     Dim count = 0
                     While listener.IsListening
                         Dim ctx As HttpListenerContext
                         Try
                             ctx = listener.GetContext()
                         Catch
                             Exit While
                         End Try
                         Using reader As New IO.StreamReader(ctx.Request.InputStream)
                             bodies.Add(reader.ReadToEnd())
                         End Using
                         ctx.Response.StatusCode = statuses(Math.Min(count, statuses.Length - 1))
                         count += 1
                         Dim ok = Text.Encoding.UTF8.GetBytes("1")
                         ctx.Response.OutputStream.Write(ok, 0, ok.Length)
                         ctx.Response.Close()
                     End While
                 End Sub)
        Return listener
    End Function

    Private Shared Function SendToTeams(statuses As Integer(), bodies As BlockingCollection(Of String)) As String
        Dim url As String = Nothing
        Dim n As New Notification(Notification.TaskKind.UpdateRevision, "App 1.0", Notification.Result.Success)
        Dim card = New TeamsMessage(n.TaskKindToString(), New MarkdownString(n.Title, New TeamsMrkdwnConverterStrategy())).ToString()
        Dim listener = StartWebhook(statuses, bodies, url)
        Using dispatcher As New NotificationDispatcher(New NotificationSenderFactory(), New AlroRex.Net.Uploader(Nothing),
                                                        New RateLimitEnforcerFactory(MessagingSystem.MSTeams),
                                                        Function() RetryPolicyFactory.GetInstance(MessagingSystem.MSTeams))
            dispatcher.SendNotification(New List(Of String) From {url}, card)
            Dim body As String = Nothing
            Assert.True(bodies.TryTake(body, 10000))
            Assert.Equal(card, body)
        End Using
        Return card
    End Function

    <Fact>
    Public Sub DispatchedNotificationReachesTeamsWebhook()
        Dim bodies As New BlockingCollection(Of String)
        Assert.Contains("WSUS Update Revised", SendToTeams({200}, bodies))
    End Sub

    <Fact>
    Public Sub TeamsMessageRejectedWith429IsSentAgain()
        Dim bodies As New BlockingCollection(Of String)
        Dim card = SendToTeams({429, 200}, bodies)
        Dim again As String = Nothing
        Assert.True(bodies.TryTake(again, 15000))
        Assert.Equal(card, again)
    End Sub

    <Fact>
    Public Sub RateLimitersDelayOnlyPastTheirThreshold()
        Dim t0 As New Date(2026, 1, 1, 10, 0, 0)
        Dim teams = New RateLimitEnforcerFactory(MessagingSystem.MSTeams).GetInstance()
        For i = 1 To 3
            teams.MessageSent(t0.AddMilliseconds(200))
        Next
        Assert.Equal(TimeSpan.Zero, teams.GetDelay(t0.AddMilliseconds(900)))
        ' After a fourth message within one second, the next waits until the oldest one is a second old.
        teams.MessageSent(t0.AddMilliseconds(900))
        Assert.Equal(TimeSpan.FromMilliseconds(300), teams.GetDelay(t0.AddMilliseconds(900)))

        Dim slack = New RateLimitEnforcerFactory(MessagingSystem.Slack).GetInstance()
        slack.MessageSent(t0)
        Assert.Equal(TimeSpan.FromSeconds(1.5), slack.GetDelay(t0.AddSeconds(0.5)))
        Assert.Throws(Of InvalidOperationException)(Function() New RateLimitEnforcerFactory(MessagingSystem.MSTeamsWorkflow).GetInstance())
    End Sub

    <Fact>
    Public Sub RetryPoliciesRetryOnlyTooManyRequestsUpToTheirLimit()
        Dim tooMany As New AlroRex.TooManyRequestsException(TimeSpan.FromSeconds(7))
        Dim slack = RetryPolicyFactory.GetInstance(MessagingSystem.Slack)
        Assert.Equal(TimeSpan.FromSeconds(7), slack.GetDelay(tooMany.RetryAfter))
        Assert.Equal(TimeSpan.FromSeconds(1), slack.GetDelay(Nothing))
        For i = 1 To 4
            Assert.True(slack.ShouldRetry(tooMany))
            slack.IncrementRetryCount()
        Next
        Assert.False(slack.ShouldRetry(tooMany))

        Dim teams = RetryPolicyFactory.GetInstance(MessagingSystem.MSTeams)
        Assert.False(teams.ShouldRetry(New HttpRequestException("NotFound")))
        teams.IncrementRetryCount()
        teams.IncrementRetryCount()
        ' The wait grows from 4 s by a fifth of the 600 s range per retry.
        Assert.Equal(TimeSpan.FromSeconds(244), teams.GetDelay(Nothing))
    End Sub

    ' Webhook "a" is always rejected with 429; "b" succeeds while the second try of "a" is under
    ' way.
    Private Class RejectingUploader
        Implements AlroRex.Net.IUploader

        Public ReadOnly ASecondTry As New Threading.ManualResetEventSlim(False)
        Public ReadOnly BSent As New Threading.ManualResetEventSlim(False)
        Public AAttempts As Integer

        Public Sub SendMessage(webHook As String, message As String) Implements AlroRex.Net.IUploader.SendMessage
            If webHook = "b" Then
                ASecondTry.Wait(10000)
                BSent.Set()
                Return
            End If
            If Threading.Interlocked.Increment(AAttempts) = 2 Then
                ASecondTry.Set()
                BSent.Wait(10000)
                Threading.Thread.Sleep(300)
            End If
            Throw New AlroRex.TooManyRequestsException(TimeSpan.Zero)
        End Sub

        Public Function Post(requestUri As String, content As HttpContent) As Task(Of HttpResponseMessage) Implements AlroRex.Net.IUploader.Post
            Throw New NotSupportedException()
        End Function

        Public Function SendMessageAsync(webhookUrl As String, message As String) As Task Implements AlroRex.Net.IUploader.SendMessageAsync
            Throw New NotSupportedException()
        End Function
    End Class

    <Fact>
    Public Sub WebhookThatKeepsFailingGivesUpAfterItsOwnRetriesWhileAnotherSucceeds()
        Dim uploader As New RejectingUploader()
        Using dispatcher As New NotificationDispatcher(New NotificationSenderFactory(), uploader,
                                                        New RateLimitEnforcerFactory(MessagingSystem.Slack),
                                                        Function() RetryPolicyFactory.GetInstance(MessagingSystem.Slack))
            dispatcher.SendNotification(New List(Of String) From {"a", "b"}, "{}")
            Assert.True(uploader.BSent.Wait(15000))
            Threading.Thread.Sleep(1000)
        End Using
        ' One try and Slack's four retries.
        Assert.Equal(5, uploader.AAttempts)
    End Sub
End Class
