' Handles each web message the page sends to the host. The message is parsed as JSON and
' dispatched on its "type" string. Where the page expects a reply, it is answered through Post
' with the request's "reqId" echoed back. Window requests act on the form directly. File requests
' open a Windows dialog on the UI thread and write what the page supplied. Scan, validation and
' feedback requests hand off to RunScan, the font library or the feedback service. An exception
' thrown inside a case is caught and sent to the page as a "host-error" message, so it does not
' escape the Async Sub.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Web.WebView2.Core

Partial Public Class MainForm

#Region "Messages from the page"

    ''' <summary>
    ''' Runs on the UI thread for each message. Because it is an Async Sub, any Await inside a case
    ''' lets later messages arrive and be handled before that case finishes.
    ''' </summary>
    Private Async Sub OnWebMessage(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim doc As JsonDocument = Nothing
        Try
            doc = JsonDocument.Parse(e.WebMessageAsJson)
        Catch
            ' Text that is not valid JSON is dropped without a reply, since no reqId can be read
            ' from it.
            Return
        End Try
        Using doc
            Dim req = doc.RootElement
            ' A top-level array or scalar carries no type or reqId, so it is ignored without a
            ' reply.
            If req.ValueKind <> JsonValueKind.Object Then Return
            ' Str gives "" for a missing or non-string property, so a message without a type
            ' matches no case and does nothing. A missing reqId is echoed back as "".
            Dim reqType As String = [Str](req, "type")
            Dim reqId As String = [Str](req, "reqId")
            Try
                Select Case reqType

                    Case "drag"
                        ' Releasing the mouse capture and then sending a non-client
                        ' left-button-down on HTCAPTION makes Windows run its own title-bar drag,
                        ' which moves the borderless window.
                        ReleaseCapture()
                        SendMessage(Handle, WM_NCLBUTTONDOWN, CType(HTCAPTION, IntPtr), IntPtr.Zero)

                    Case "minimize"
                        WindowState = FormWindowState.Minimized
                    Case "maximize-toggle"
                        WindowState = If(WindowState = FormWindowState.Maximized, FormWindowState.Normal, FormWindowState.Maximized)
                    Case "close"
                        ' Closing raises FormClosing, whose handler cancels any running scan.
                        Close()

                    ' This is the page's startup handshake. settings.json is sent as a raw string,
                    ' or "" when the file is absent, so the page parses it itself. The feedback
                    ' flush is started after the reply and is not awaited.
                    Case "hello"
                        Dim settingsJson As String = ""
                        Dim sp As String = Path.Combine(_dataDir, "settings.json")
                        If File.Exists(sp) Then settingsJson = File.ReadAllText(sp, Encoding.UTF8)
                        Post(New With {.type = "hello", .version = AppVersion,
                                       .portable = _portable, .dataDir = _dataDir,
                                       .settings = settingsJson,
                                       .systemFolders = FontLibrary.SystemFontFolders(),
                                       .feedback = _feedback.State()})
                        _feedback.FlushAsync()

                    Case "save-settings"
                        ' Writes the page's "data" string verbatim, without a byte order mark, to
                        ' the same file that hello reads. A missing data property writes an empty
                        ' file.
                        File.WriteAllText(Path.Combine(_dataDir, "settings.json"), [Str](req, "data"), New UTF8Encoding(False))

                    Case "pick-folder"
                        Using dlg As New FolderBrowserDialog With {.Description = "Choose a folder that contains fonts (sub-folders are included)"}
                            ' Cancelling the dialog posts nothing back.
                            If dlg.ShowDialog(Me) = DialogResult.OK Then
                                Post(New With {.type = "folder-picked", .path = dlg.SelectedPath})
                            End If
                        End Using

                    Case "scan"
                        Dim folders As New List(Of String)()
                        Dim fp As JsonElement
                        ' Non-string entries are skipped. A missing or non-array folders property
                        ' scans with an empty list.
                        If req.TryGetProperty("folders", fp) AndAlso fp.ValueKind = JsonValueKind.Array Then
                            For Each f In fp.EnumerateArray()
                                If f.ValueKind = JsonValueKind.[String] Then folders.Add(f.GetString())
                            Next
                        End If
                        ' Bool is true only for a JSON true. Awaiting keeps this handler running
                        ' until the scan and its hash pass have finished.
                        Await RunScan([Bool](req, "system"), folders)

                    Case "cancel-scan"
                        ' Cancels the most recent scan's token source, which RunScan checks after
                        ' the scan and after hashing. Does nothing if no scan has started.
                        If _scanCts IsNot Nothing Then _scanCts.Cancel()

                    Case "validate"
                        ' Int gives 0 for a missing or non-integer faceId, and 0 is then looked up
                        ' like any other id.
                        Dim face = _library.GetFace([Int](req, "faceId"))
                        If face Is Nothing Then
                            ' An unknown face still gets a validate-result, holding one failed
                            ' check, so the page's pending request is answered.
                            Post(New With {.type = "validate-result", .reqId = reqId, .checks = New List(Of ValidationCheck) From {
                                New ValidationCheck With {.Name = "Find font", .Result = "fail", .Detail = "Font is not in the current library"}}})
                            Return
                        End If
                        ' Validation reads the font file on a pool thread, keeping the UI thread
                        ' free.
                        Dim checks = Await Task.Run(Function() SfntFont.Validate(face.Path, face.CollectionIndex))
                        Post(New With {.type = "validate-result", .reqId = reqId, .checks = checks})

                    Case "reveal"
                        Dim face = _library.GetFace([Int](req, "faceId"))
                        If face IsNot Nothing AndAlso File.Exists(face.Path) Then
                            ' The path is quoted so that a path containing spaces reaches Explorer
                            ' as one argument to /select.
                            Process.Start(New ProcessStartInfo("explorer.exe", "/select,""" & face.Path & """") With {.UseShellExecute = True})
                        End If

                    Case "open-url"
                        Dim u As Uri = Nothing
                        ' Only absolute https URLs whose host passes IsAllowedHost are opened in
                        ' the default browser. Anything else is ignored without a reply.
                        If Uri.TryCreate([Str](req, "url"), UriKind.Absolute, u) AndAlso
                           u.Scheme = "https" AndAlso IsAllowedHost(u.Host) Then
                            Process.Start(New ProcessStartInfo(u.AbsoluteUri) With {.UseShellExecute = True})
                        End If

                    Case "register", "review"
                        Dim dp As JsonElement
                        ' Without an object "data" property, the handler returns and no
                        ' submit-result is posted.
                        If Not (req.TryGetProperty("data", dp) AndAlso dp.ValueKind = JsonValueKind.Object) Then Return
                        ' The element is re-parsed into a mutable JsonObject, because JsonDocument
                        ' is read-only and is disposed when this handler's Using ends.
                        Dim fields = JsonNode.Parse(dp.GetRawText()).AsObject()
                        Dim result = Await _feedback.SubmitAsync(reqType, fields, AppVersion)
                        ' The reply includes the service's updated state, so the page can refresh
                        ' without another hello.
                        Post(New With {.type = "submit-result", .reqId = reqId, .kind = reqType,
                                       .status = result.Status, .message = result.Message,
                                       .state = _feedback.State()})

                    Case "save-text"
                        ' The filter string comes from the page. One not in "label|pattern" form
                        ' makes the Filter setter throw, which is reported as a host-error.
                        Using dlg As New SaveFileDialog With {.FileName = [Str](req, "suggested"), .Filter = [Str](req, "filter")}
                            If dlg.ShowDialog(Me) = DialogResult.OK Then
                                ' Text exports get a UTF-8 byte order mark, unlike settings.json.
                                File.WriteAllText(dlg.FileName, [Str](req, "content"), New UTF8Encoding(True))
                                Post(New With {.type = "saved", .reqId = reqId, .path = dlg.FileName})
                            Else
                                ' A cancelled dialog still answers, with a null path, so the page
                                ' can tell a cancel from a saved file.
                                Post(New With {.type = "saved", .reqId = reqId, .path = DirectCast(Nothing, String)})
                            End If
                        End Using

                    Case "save-png"
                        Using dlg As New SaveFileDialog With {.FileName = [Str](req, "suggested"), .Filter = "PNG image (*.png)|*.png"}
                            If dlg.ShowDialog(Me) = DialogResult.OK Then
                                Dim b64 As String = [Str](req, "dataUrl")
                                ' The page sends a data URL such as "data:image/png;base64,AAAA",
                                ' and everything after the first comma is decoded. With no comma,
                                ' IndexOf gives -1 and Substring(0) decodes the whole string.
                                Dim comma As Integer = b64.IndexOf(","c)
                                File.WriteAllBytes(dlg.FileName, Convert.FromBase64String(b64.Substring(comma + 1)))
                                Post(New With {.type = "saved", .reqId = reqId, .path = dlg.FileName})
                            Else
                                Post(New With {.type = "saved", .reqId = reqId, .path = DirectCast(Nothing, String)})
                            End If
                        End Using

                    Case "export-pdf"
                        ' Prints vector text through the WebView2 print engine — the host supplies a
                        ' Save dialog and marks the page as printing while the PDF is made.
                        Using dlg As New SaveFileDialog With {.FileName = [Str](req, "suggested"), .Filter = "PDF document (*.pdf)|*.pdf"}
                            If dlg.ShowDialog(Me) = DialogResult.OK Then
                                ' WebView2 print margins are in inches, so 0.4 is about 10 mm on
                                ' each side.
                                Dim settings = _webView.CoreWebView2.Environment.CreatePrintSettings()
                                settings.ShouldPrintBackgrounds = True
                                settings.ShouldPrintHeaderAndFooter = False
                                settings.Orientation = If([Str](req, "orientation") = "landscape",
                                    CoreWebView2PrintOrientation.Landscape, CoreWebView2PrintOrientation.Portrait)
                                settings.MarginTop = 0.4
                                settings.MarginBottom = 0.4
                                settings.MarginLeft = 0.4
                                settings.MarginRight = 0.4
                                ' The printing class is on the body only while PrintToPdfAsync
                                ' runs, so page styles keyed to it apply only to the PDF.
                                Await _webView.CoreWebView2.ExecuteScriptAsync("document.body.classList.add('printing')")
                                Dim ok = Await _webView.CoreWebView2.PrintToPdfAsync(dlg.FileName, settings)
                                Await _webView.CoreWebView2.ExecuteScriptAsync("document.body.classList.remove('printing')")
                                ' PrintToPdfAsync returns False when no PDF was written, and that
                                ' is reported as a null path, the same as a cancel.
                                Post(New With {.type = "saved", .reqId = reqId, .path = If(ok, dlg.FileName, DirectCast(Nothing, String))})
                            Else
                                Post(New With {.type = "saved", .reqId = reqId, .path = DirectCast(Nothing, String)})
                            End If
                        End Using
                End Select
            Catch ex As Exception
                ' The reqId lets the page settle the matching pending request, and "during" names
                ' the request type that failed.
                Post(New With {.type = "host-error", .reqId = reqId, .message = ex.Message, .during = reqType})
            End Try
        End Using
    End Sub

#End Region

End Class
