' Stands in for the maker's feedback server: takes the registration and review forms that
' FeedbackService posts and appends each accepted one to a store file as one JSON line.
' Usage: FeedbackServer.exe <port> <store file>; it listens on 127.0.0.1 only.
Imports System.Net
Imports System.Text.Json.Nodes

Module Program

    Sub Main(args As String())
        Dim store = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Feedback server stand-in on http://127.0.0.1:" & args(0) & "/, storing in " & store)
        Do
            Dim ctx = listener.GetContext()
            Dim status As Integer = 404, message As String = "Not found"
            Try
                Dim kind = ctx.Request.Url.AbsolutePath.Trim("/"c)
                If ctx.Request.HttpMethod = "POST" AndAlso (kind = "register" OrElse kind = "review") Then
                    Dim fields As JsonObject = Nothing
                    Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                        fields = TryCast(JsonNode.Parse(reader.ReadToEnd()), JsonObject)
                    End Using
                    message = If(fields Is Nothing, "The body must be a JSON object", Check(kind, fields))
                    status = 400
                    If message Is Nothing Then
                        File.AppendAllText(store, New JsonObject From {{"kind", kind}, {"fields", fields}}.ToJsonString() & vbLf)
                        status = 200
                        message = If(kind = "register", "Thank you, " & fields("name").ToString().Trim() & ": your registration was recorded",
                                     "Thank you: your " & fields("rating").ToString() & "-star review was recorded")
                    End If
                End If
            Catch ex As Exception
                status = 400
                message = "Unreadable request: " & ex.Message
            End Try
            Dim body = Encoding.UTF8.GetBytes(New JsonObject From {{"message", message}}.ToJsonString())
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>What is wrong with the fields, or Nothing when they are acceptable.</summary>
    Private Function Check(kind As String, fields As JsonObject) As String
        If kind = "register" Then
            If Text(fields, "name").Trim() = "" Then Return "A name is needed"
            If Not Text(fields, "email").Contains("@") Then Return "A valid email address is needed"
            Return Nothing
        End If
        Dim rating = TryCast(fields("rating"), JsonValue)
        Dim stars As Integer
        If rating Is Nothing OrElse Not rating.TryGetValue(stars) OrElse stars < 1 OrElse stars > 5 Then Return "The rating must be a whole number from 1 to 5"
        Return Nothing
    End Function

    Private Function Text(fields As JsonObject, name As String) As String
        Dim value = TryCast(fields(name), JsonValue)
        Dim s As String = Nothing
        Return If(value IsNot Nothing AndAlso value.TryGetValue(s), s, "")
    End Function

End Module
