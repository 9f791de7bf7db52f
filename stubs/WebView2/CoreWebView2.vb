' Stands in for the WebView2 runtime's CoreWebView2 and its helper types: the page lives in
' Debian's chromium, driven through the Chrome DevTools protocol (DevToolsConnection).
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2HostResourceAccessKind
        Allow = 1
    End Enum

    Public Enum CoreWebView2WebResourceContext
        All = 0
    End Enum

    Public Enum CoreWebView2PrintOrientation
        Portrait = 0
        Landscape = 1
    End Enum

    ''' <summary>
    ''' CreateAsync returns at once without looking for a browser, whereas WebView2's CreateAsync
    ''' fails when no WebView2 runtime can be found.
    ''' </summary>
    Public Class CoreWebView2Environment
        Friend ReadOnly BrowserExecutableFolder As String
        Friend ReadOnly UserDataFolder As String

        Private Sub New(browserExecutableFolder As String, userDataFolder As String)
            Me.BrowserExecutableFolder = browserExecutableFolder
            Me.UserDataFolder = userDataFolder
        End Sub

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(browserExecutableFolder, userDataFolder))
        End Function

        ''' <summary>headers: "Name: value" lines joined by CRLF.</summary>
        Public Function CreateWebResourceResponse(content As Stream, statusCode As Integer, reasonPhrase As String, headers As String) As CoreWebView2WebResourceResponse
            Return New CoreWebView2WebResourceResponse With {.Content = content, .StatusCode = statusCode, .ReasonPhrase = reasonPhrase, .Headers = headers}
        End Function

        Public Function CreatePrintSettings() As CoreWebView2PrintSettings
            Return New CoreWebView2PrintSettings()
        End Function
    End Class

    ''' <summary>
    ''' These settings are stored but never read, so setting one to False changes nothing here. In
    ''' WebView2 it turns off DevTools, the default context menu or the status bar.
    ''' </summary>
    Public Class CoreWebView2Settings
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
    End Class

    Public Class CoreWebView2PrintSettings
        Public Property Orientation As CoreWebView2PrintOrientation
        Public Property ShouldPrintBackgrounds As Boolean
        Public Property ShouldPrintHeaderAndFooter As Boolean
        Public Property MarginTop As Double = 0.4
        Public Property MarginBottom As Double = 0.4
        Public Property MarginLeft As Double = 0.4
        Public Property MarginRight As Double = 0.4
    End Class

    Public Class CoreWebView2WebResourceResponse
        Friend Content As Stream
        Friend StatusCode As Integer
        Friend ReasonPhrase As String
        Friend Headers As String
    End Class

    ''' <summary>
    ''' Only the URI is carried. WebView2's request also exposes Method, Headers and Content.
    ''' </summary>
    Public Class CoreWebView2WebResourceRequest
        Public Property Uri As String
    End Class

    ''' <summary>
    ''' Unlike WebView2, these args have no GetDeferral, so a handler must set Response before it
    ''' returns. AnswerRequest reads it right after raising the event.
    ''' </summary>
    Public Class CoreWebView2WebResourceRequestedEventArgs
        Inherits EventArgs
        Public Property Request As CoreWebView2WebResourceRequest
        Public Property Response As CoreWebView2WebResourceResponse
    End Class

    ''' <summary>
    ''' Only WebMessageAsJson is given. WebView2's args also offer Source and
    ''' TryGetWebMessageAsString.
    ''' </summary>
    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Public Property WebMessageAsJson As String
    End Class

    Public Class CoreWebView2NewWindowRequestedEventArgs
        Inherits EventArgs
        Public Property Uri As String
        Public Property Handled As Boolean
    End Class

    Public Class CoreWebView2
        ' Runs before any script of each page: window.chrome.webview over the __wv2post binding.
        Private Const BridgeScript As String = "(function () {
  var listeners = [];
  window.chrome = window.chrome || {};
  window.chrome.webview = {
    postMessage: function (obj) { window.__wv2post(JSON.stringify(obj)); },
    addEventListener: function (type, f) { if (type === 'message') listeners.push(f); },
    removeEventListener: function (type, f) { var i = listeners.indexOf(f); if (i >= 0) listeners.splice(i, 1); },
    __dispatch: function (text) {
      listeners.slice().forEach(function (f) { try { f({ data: text }); } catch (e) { console.error(e); } });
    }
  };
})();"

        Private ReadOnly _cdp As DevToolsConnection
        Private ReadOnly _ui As Control
        Private ReadOnly _targetId As String
        Private ReadOnly _hosts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _filters As New List(Of Regex)

        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property Environment As CoreWebView2Environment

        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Public Event WebResourceRequested As EventHandler(Of CoreWebView2WebResourceRequestedEventArgs)
        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)

        Friend Sub New(cdp As DevToolsConnection, ui As Control, environment As CoreWebView2Environment, targetId As String)
            _cdp = cdp
            _ui = ui
            Me.Environment = environment
            _targetId = targetId
            AddHandler _cdp.EventReceived, AddressOf OnDevToolsEvent
        End Sub

        Friend Async Function InitAsync() As Task
            Await _cdp.Send("Target.setDiscoverTargets", New JsonObject From {{"discover", True}}, True)
            Await _cdp.Send("Page.enable")
            Await _cdp.Send("Runtime.enable")
            Await _cdp.Send("Runtime.addBinding", New JsonObject From {{"name", "__wv2post"}})
            Await _cdp.Send("Page.addScriptToEvaluateOnNewDocument", New JsonObject From {{"source", BridgeScript}})
            Await _cdp.Send("Fetch.enable", New JsonObject From {{"patterns", New JsonArray(New JsonObject From {{"urlPattern", "*"}})}})
        End Function

        Public Sub SetVirtualHostNameToFolderMapping(hostName As String, folderPath As String, accessKind As CoreWebView2HostResourceAccessKind)
            ' accessKind is ignored, so any page may load the mapped files. In WebView2, the Deny
            ' and DenyCors kinds limit access from other origins.
            _hosts(hostName) = Path.GetFullPath(folderPath)
        End Sub

        ''' <summary>The pattern's * matches any run of characters.</summary>
        Public Sub AddWebResourceRequestedFilter(uri As String, resourceContext As CoreWebView2WebResourceContext)
            ' resourceContext is ignored, so the filter matches requests of every kind. WebView2
            ' raises WebResourceRequested only for requests of the given context.
            _filters.Add(New Regex("^" & Regex.Escape(uri).Replace("\*", ".*") & "$", RegexOptions.IgnoreCase))
        End Sub

        Public Sub Navigate(uri As String)
            ' The command is not awaited, so a malformed URI raises nothing here. WebView2's
            ' Navigate throws ArgumentException for one.
            _cdp.Send("Page.navigate", New JsonObject From {{"url", uri}})
        End Sub

        Public Sub PostWebMessageAsString(webMessageAsString As String)
            _cdp.Send("Runtime.evaluate", New JsonObject From {{"expression", "window.chrome.webview.__dispatch(" & JsonValue.Create(webMessageAsString).ToJsonString() & ")"}})
        End Sub

        ''' <summary>Gives the JSON of the script's result; "null" for undefined or a thrown error.</summary>
        Public Async Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Dim r = Await _cdp.Send("Runtime.evaluate", New JsonObject From {{"expression", javaScript}, {"returnByValue", True}})
            Dim value = r("result")?("value")
            If r("exceptionDetails") IsNot Nothing OrElse value Is Nothing Then Return "null"
            Return value.ToJsonString()
        End Function

        Public Async Function PrintToPdfAsync(resultFilePath As String, Optional printSettings As CoreWebView2PrintSettings = Nothing) As Task(Of Boolean)
            Dim s = If(printSettings, New CoreWebView2PrintSettings())
            Try
                Dim r = Await _cdp.Send("Page.printToPDF", New JsonObject From {
                    {"landscape", s.Orientation = CoreWebView2PrintOrientation.Landscape},
                    {"printBackground", s.ShouldPrintBackgrounds},
                    {"displayHeaderFooter", s.ShouldPrintHeaderAndFooter},
                    {"marginTop", s.MarginTop}, {"marginBottom", s.MarginBottom},
                    {"marginLeft", s.MarginLeft}, {"marginRight", s.MarginRight}})
                File.WriteAllBytes(resultFilePath, Convert.FromBase64String(r("data").GetValue(Of String)()))
                Return True
            Catch
                Return False
            End Try
        End Function

        ' Runs on the receiving thread; whatever reaches MainForm is raised on the UI thread.
        Private Sub OnDevToolsEvent(method As String, p As JsonObject)
            Select Case method
                Case "Runtime.bindingCalled"
                    If p("name").GetValue(Of String)() <> "__wv2post" Then Return
                    Dim json = p("payload").GetValue(Of String)()
                    _ui.BeginInvoke(New Action(Sub() RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs With {.WebMessageAsJson = json})))
                Case "Fetch.requestPaused"
                    _ui.BeginInvoke(New Action(Sub() AnswerRequest(p("requestId").GetValue(Of String)(), p("request")("url").GetValue(Of String)())))
                Case "Target.targetCreated"
                    Dim info = p("targetInfo")
                    If info("openerId")?.GetValue(Of String)() <> _targetId OrElse info("type").GetValue(Of String)() <> "page" Then Return
                    _ui.BeginInvoke(New Action(Sub() OpenWindow(info("targetId").GetValue(Of String)(), info("url").GetValue(Of String)())))
            End Select
        End Sub

        Private Sub OpenWindow(targetId As String, url As String)
            Dim args As New CoreWebView2NewWindowRequestedEventArgs With {.Uri = url}
            RaiseEvent NewWindowRequested(Me, args)
            ' When no handler sets Handled, the page chromium already opened stays alive but is
            ' never shown. WebView2 instead opens such a page in a popup window.
            If args.Handled Then _cdp.Send("Target.closeTarget", New JsonObject From {{"targetId", targetId}}, True)
        End Sub

        ''' <summary>
        ''' A mapped host is answered from its folder, a URL matching a filter by the
        ''' WebResourceRequested handlers; any other request goes on to the network.
        ''' </summary>
        Private Sub AnswerRequest(requestId As String, url As String)
            Dim u As Uri = Nothing
            Dim folder As String = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, u) AndAlso _hosts.TryGetValue(u.Host, folder) Then
                Dim file = Path.GetFullPath(Path.Combine(folder, Uri.UnescapeDataString(u.AbsolutePath).TrimStart("/"c)))
                If file.StartsWith(folder & Path.DirectorySeparatorChar, StringComparison.Ordinal) AndAlso IO.File.Exists(file) Then
                    Fulfill(requestId, 200, "OK", "Content-Type: " & ContentType(file), IO.File.ReadAllBytes(file))
                Else
                    Fulfill(requestId, 404, "Not Found", "Content-Type: text/plain", Encoding.UTF8.GetBytes("Not found"))
                End If
                Return
            End If
            If _filters.Any(Function(f) f.IsMatch(url)) Then
                Dim args As New CoreWebView2WebResourceRequestedEventArgs With {.Request = New CoreWebView2WebResourceRequest With {.Uri = url}}
                RaiseEvent WebResourceRequested(Me, args)
                Dim r = args.Response
                If r IsNot Nothing Then
                    Dim body As New MemoryStream()
                    If r.Content IsNot Nothing Then
                        Using r.Content
                            r.Content.CopyTo(body)
                        End Using
                    End If
                    Fulfill(requestId, r.StatusCode, r.ReasonPhrase, r.Headers, body.ToArray())
                    Return
                End If
            End If
            _cdp.Send("Fetch.continueRequest", New JsonObject From {{"requestId", requestId}})
        End Sub

        Private Sub Fulfill(requestId As String, status As Integer, reason As String, headers As String, body As Byte())
            Dim list As New JsonArray()
            For Each line In If(headers, "").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim colon = line.IndexOf(":"c)
                If colon > 0 Then list.Add(New JsonObject From {{"name", line.Substring(0, colon).Trim()}, {"value", line.Substring(colon + 1).Trim()}})
            Next
            _cdp.Send("Fetch.fulfillRequest", New JsonObject From {
                {"requestId", requestId}, {"responseCode", status}, {"responsePhrase", If(reason, "")},
                {"responseHeaders", list}, {"body", Convert.ToBase64String(body)}})
        End Sub

        Private Shared Function ContentType(file As String) As String
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".html", ".htm" : Return "text/html; charset=utf-8"
                Case ".js" : Return "text/javascript; charset=utf-8"
                Case ".css" : Return "text/css; charset=utf-8"
                Case ".json" : Return "application/json"
                Case ".png" : Return "image/png"
                Case ".svg" : Return "image/svg+xml"
                Case ".ico" : Return "image/x-icon"
                Case ".ttf" : Return "font/ttf"
                Case ".otf" : Return "font/otf"
                Case Else : Return "application/octet-stream"
            End Select
        End Function
    End Class

End Namespace
