' Runs one font scan for the page and streams its results. The library scan runs on a pool thread
' and reports progress through Post. The face list is then sent in chunks, followed by a summary,
' and last a hash map computed on another pool thread. Each run cancels the previous token source
' and stores its own in _scanCts. A superseded run therefore finds its local token cancelled and
' skips the posts guarded by those checks.
Imports System.IO
Imports System.Threading

Partial Public Class MainForm

#Region "Scan orchestration (off the UI thread)"

    Private Async Function RunScan(includeSystem As Boolean, folders As List(Of String)) As Task
        If _scanCts IsNot Nothing Then _scanCts.Cancel()
        Dim cts As New CancellationTokenSource()
        _scanCts = cts
        Post(New With {.type = "scan-start"})

        ' The progress callback runs on the worker thread. Post marshals it to the UI thread, and
        ' only the file name of the current path is sent.
        Dim stats = Await Task.Run(
            Function() _library.Scan(includeSystem, folders, True,
                                     Sub(done As Integer, total As Integer, cur As String) Post(New With {.type = "scan-progress", .done = done, .total = total, .current = Path.GetFileName(cur)}),
                                     cts.Token))

        ' The check comes after Scan returns, so a cancelled run waits for the library to stop and
        ' then sends only scan-cancelled.
        If cts.IsCancellationRequested Then
            Post(New With {.type = "scan-cancelled"})
            Return
        End If

        ' Stream the face catalogue to the page in chunks.
        Dim faces = _library.AllFaces()
        ' With 150 per chunk, 400 faces go out as chunks starting at 0, 150 and 300, the last
        ' holding 100. Zero faces send no chunk, but scan-done is still posted.
        Dim chunk As Integer = 150
        For i = 0 To faces.Count - 1 Step chunk
            Post(New With {.type = "scan-chunk", .faces = faces.Skip(i).Take(chunk).ToList()})
        Next
        Post(New With {.type = "scan-done", .files = stats.FilesSeen, .faces = stats.FacesRead,
                       .unsupported = stats.Unsupported, .failed = stats.Failed, .failedFiles = stats.FailedFiles})

        ' Hash candidates are computed off-thread and sent unless the scan was cancelled meanwhile.
        Dim dupHashes = Await Task.Run(Function() _library.HashCandidates(cts.Token, Nothing))
        If Not cts.IsCancellationRequested Then Post(New With {.type = "hashes", .map = dupHashes})
    End Function

#End Region

End Class
