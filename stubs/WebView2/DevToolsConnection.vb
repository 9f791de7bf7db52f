' Stands in for the WebView2 runtime: the connection to Debian's chromium through the Chrome
' DevTools protocol, one WebSocket to the browser with the page's commands sent in its session.
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading

Namespace Microsoft.Web.WebView2.Core

    Friend Class DevToolsConnection
        Private ReadOnly _socket As New ClientWebSocket()
        Private ReadOnly _pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of JsonNode))
        Private ReadOnly _sendLock As New Object()
        Private _sendChain As Task = Task.FromResult(0)
        Private _nextId As Integer

        ''' <summary>The page's session; commands sent without toBrowser carry it once it is set.</summary>
        Public SessionId As String

        ''' <summary>Raised on the receiving thread for every protocol event.</summary>
        Public Event EventReceived(method As String, params As JsonObject)

        Public Async Function ConnectAsync(url As String) As Task
            Await _socket.ConnectAsync(New Uri(url), CancellationToken.None)
            Dim receiving = Task.Run(AddressOf ReceiveLoop)
        End Function

        ''' <summary>Sends a command; the task gives its result, or fails with the protocol's error.</summary>
        Public Function Send(method As String, Optional params As JsonObject = Nothing, Optional toBrowser As Boolean = False) As Task(Of JsonNode)
            Dim id = Interlocked.Increment(_nextId)
            Dim msg As New JsonObject From {{"id", id}, {"method", method}, {"params", If(params, New JsonObject())}}
            If Not toBrowser AndAlso SessionId IsNot Nothing Then msg("sessionId") = SessionId
            Dim tcs As New TaskCompletionSource(Of JsonNode)(TaskCreationOptions.RunContinuationsAsynchronously)
            _pending(id) = tcs
            Dim bytes = Encoding.UTF8.GetBytes(msg.ToJsonString())
            ' Each send waits for the one before it, so messages reach the socket one at a time and
            ' in the order they were made.
            SyncLock _sendLock
                _sendChain = _sendChain.ContinueWith(Function(prev) _socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None)).Unwrap()
                _sendChain.ContinueWith(Sub(t)
                                            If t.IsFaulted Then tcs.TrySetException(t.Exception.InnerException)
                                        End Sub)
            End SyncLock
            Return tcs.Task
        End Function

        Private Async Function ReceiveLoop() As Task
            Dim buffer(65535) As Byte
            Dim message As New MemoryStream()
            Try
                While _socket.State = WebSocketState.Open
                    Dim r = Await _socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                    If r.MessageType = WebSocketMessageType.Close Then Exit While
                    message.Write(buffer, 0, r.Count)
                    If Not r.EndOfMessage Then Continue While
                    Dim msg = JsonNode.Parse(Encoding.UTF8.GetString(message.GetBuffer(), 0, CInt(message.Length))).AsObject()
                    message.SetLength(0)
                    Dispatch(msg)
                End While
            Catch
            End Try
            For Each p In _pending.Values
                p.TrySetException(New IOException("The browser connection is closed"))
            Next
        End Function

        Private Sub Dispatch(msg As JsonObject)
            If msg("id") Is Nothing Then
                Try
                    RaiseEvent EventReceived(msg("method").GetValue(Of String)(), If(msg("params")?.AsObject(), New JsonObject()))
                Catch
                    ' A handler failing (the window being gone, say) must not end the receiving.
                End Try
                Return
            End If
            Dim tcs As TaskCompletionSource(Of JsonNode) = Nothing
            If Not _pending.TryRemove(msg("id").GetValue(Of Integer)(), tcs) Then Return
            If msg("error") IsNot Nothing Then
                tcs.TrySetException(New InvalidOperationException(msg("error")("message")?.ToString()))
            Else
                tcs.TrySetResult(msg("result"))
            End If
        End Sub
    End Class

End Namespace
