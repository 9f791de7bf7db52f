Imports System.Text.Json.Nodes
Imports FontPreviewerPP

Public Class FeedbackServiceTests

    ''' <summary>
    ''' Builds the fields of a registration; the rejection test passes an empty email to get it
    ''' refused.
    ''' </summary>
    Private Shared Function Registration(email As String) As JsonObject
        Return New JsonObject From {{"name", "Ann Example"}, {"email", email}}
    End Function

    <Fact>
    Public Async Function SubmitAsync_SendsARegistration() As Task
        Using server = New FeedbackServerProcess().Start()
            ' A fresh data folder means the service starts with nothing pending or registered from
            ' other tests.
            Dim service As New FeedbackService(NewFolder(), server.Url)
            Dim result = Await service.SubmitAsync("register", Registration("ann@example.org"), "1.0.0")
            Assert.Equal("sent", result.Status)
            Assert.Contains("Ann Example", result.Message)
            Assert.True(service.State().Registered)
            ' Single fails unless exactly one line reached the store; appVersion is expected among
            ' the fields with the value given as the third argument.
            Dim stored = JsonNode.Parse(server.StoredLines().Single())
            Assert.Equal("ann@example.org", stored("fields")("email").GetValue(Of String)())
            Assert.Equal("1.0.0", stored("fields")("appVersion").GetValue(Of String)())
        End Using
    End Function

    <Fact>
    Public Async Function SubmitAsync_RejectedIsNotQueued() As Task
        Using server = New FeedbackServerProcess().Start()
            Dim service As New FeedbackService(NewFolder(), server.Url)
            Dim result = Await service.SubmitAsync("register", Registration(""), "1.0.0")
            Assert.Equal("rejected", result.Status)
            Assert.Equal("A valid email address is needed", result.Message)
            ' A rejection is final: nothing is left pending for a later flush, and nothing reaches
            ' the server.
            Assert.Equal(0, service.State().Pending)
            Assert.False(service.State().Registered)
            Assert.Empty(server.StoredLines())
        End Using
    End Function

    <Fact>
    Public Async Function FlushAsync_SendsWhatWasQueuedWhileTheServerWasDown() As Task
        ' This instance is never started, so its Url points at a free port with nothing listening,
        ' and the submission can only be queued.
        Dim down As New FeedbackServerProcess()
        Dim dataDir = NewFolder()
        Dim result = Await New FeedbackService(dataDir, down.Url).SubmitAsync("register", Registration("ann@example.org"), "1.0.0")
        Assert.Equal("queued", result.Status)
        ' A new service on the same data folder stands for the program's next start.
        Dim service As New FeedbackService(dataDir, down.Url)
        Assert.Equal(1, service.State().Pending)
        ' Reusing the down port makes the server appear at exactly the Url the service was built
        ' with.
        Using server = New FeedbackServerProcess(down.Port).Start()
            ' Flushing sends the queued registration; Pending back at zero and a single stored
            ' line show it went out exactly once.
            Await service.FlushAsync()
            Assert.Equal(0, service.State().Pending)
            Assert.True(service.State().Registered)
            Assert.Single(server.StoredLines())
        End Using
    End Function

End Class
