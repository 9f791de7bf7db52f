Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Threading

''' <summary>Status is "sent", "rejected" or "queued"; Message is for the user.</summary>
Public Class FeedbackResult
    Public Property Status As String
    Public Property Message As String
End Class

''' <summary>
''' Sends the page's registration and review forms to the feedback server. A submission that gets
''' no answer is queued in feedback.json under the data folder and sent again by FlushAsync.
''' </summary>
Public Class FeedbackService

    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
    Private ReadOnly _endpoint As String
    Private ReadOnly _statePath As String
    ''' <summary>Guards every read-modify-write of feedback.json.</summary>
    Private ReadOnly _lock As New Object()
    ''' <summary>One flush at a time, so that no queued submission is sent twice.</summary>
    Private ReadOnly _flushing As New SemaphoreSlim(1, 1)

    ''' <summary>Nothing as endpoint means FONTPREVIEWERPP_FEEDBACK_URL, else the maker's server.</summary>
    Public Sub New(dataDir As String, endpoint As String)
        If endpoint Is Nothing Then endpoint = Environment.GetEnvironmentVariable("FONTPREVIEWERPP_FEEDBACK_URL")
        If String.IsNullOrEmpty(endpoint) Then endpoint = "https://company-store.example/feedback/"
        _endpoint = If(endpoint.EndsWith("/"), endpoint, endpoint & "/")
        _statePath = Path.Combine(dataDir, "feedback.json")
    End Sub

    Public Function State() As Object
        Dim st = Update(Nothing)
        Return New With {.Registered = CBool(st("registered")), .Reviewed = CBool(st("reviewed")), .Pending = st("queue").AsArray().Count}
    End Function

    Public Async Function SubmitAsync(kind As String, fields As JsonObject, appVersion As String) As Task(Of FeedbackResult)
        fields("appVersion") = appVersion
        Dim result = Await SendAsync(kind, fields)
        If result Is Nothing Then
            Update(Sub(st) st("queue").AsArray().Add(New JsonObject From {{"kind", kind}, {"fields", JsonNode.Parse(fields.ToJsonString())}}))
            Return New FeedbackResult With {.Status = "queued", .Message = "The feedback server did not answer; this will be sent later."}
        End If
        If result.Status = "sent" Then MarkDone(kind)
        Return result
    End Function

    ''' <summary>Sends the queue in order and stops at the first submission that gets no answer.</summary>
    Public Async Function FlushAsync() As Task
        If Not Await _flushing.WaitAsync(0) Then Return
        Try
            Do
                Dim first = Update(Nothing)("queue").AsArray().FirstOrDefault()
                If first Is Nothing Then Exit Do
                Dim kind = first("kind").GetValue(Of String)()
                Dim result = Await SendAsync(kind, first("fields").AsObject())
                If result Is Nothing Then Exit Do
                ' Submissions queued meanwhile were added behind it, so the first is still this one.
                Update(Sub(st) st("queue").AsArray().RemoveAt(0))
                If result.Status = "sent" Then MarkDone(kind)
            Loop
        Catch
            ' Nobody awaits a flush; what is left stays queued for the next one.
        Finally
            _flushing.Release()
        End Try
    End Function

    ''' <summary>A register that was sent makes "registered", a review "reviewed".</summary>
    Private Sub MarkDone(kind As String)
        Update(Sub(st) st(kind & "ed") = True)
    End Sub

    ''' <summary>Nothing when no answer came: refused, timed out, or a 5xx.</summary>
    Private Async Function SendAsync(kind As String, fields As JsonObject) As Task(Of FeedbackResult)
        Try
            Using content As New StringContent(fields.ToJsonString(), Encoding.UTF8, "application/json"),
                  resp = Await Http.PostAsync(_endpoint & kind, content)
                Dim code = CInt(resp.StatusCode)
                If code < 200 OrElse code >= 500 OrElse (code >= 300 AndAlso code < 400) Then Return Nothing
                Dim message = resp.ReasonPhrase
                Try
                    message = JsonNode.Parse(Await resp.Content.ReadAsStringAsync())("message").GetValue(Of String)()
                Catch
                End Try
                Return New FeedbackResult With {.Status = If(code < 300, "sent", "rejected"), .Message = message}
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            Return Nothing
        End Try
    End Function

    ''' <summary>Loads feedback.json, applies change (when given) and saves it; gives the state.</summary>
    Private Function Update(change As Action(Of JsonObject)) As JsonObject
        SyncLock _lock
            Dim st As JsonObject = Nothing
            Try
                st = JsonNode.Parse(File.ReadAllText(_statePath)).AsObject()
            Catch
                st = New JsonObject From {{"registered", False}, {"reviewed", False}, {"queue", New JsonArray()}}
            End Try
            If change IsNot Nothing Then
                change(st)
                File.WriteAllText(_statePath, st.ToJsonString())
            End If
            Return st
        End SyncLock
    End Function

End Class
