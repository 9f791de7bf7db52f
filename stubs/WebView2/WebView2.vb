' Stands in for the WebView2 WinForms control and its runtime: Debian's chromium runs headless,
' its screencast frames are painted here, and mouse and keyboard input is passed on to the page.
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Private Shared ReadOnly KeyNames As New Dictionary(Of Keys, String) From {
            {Keys.Enter, "Enter"}, {Keys.Back, "Backspace"}, {Keys.Delete, "Delete"}, {Keys.Tab, "Tab"},
            {Keys.Left, "ArrowLeft"}, {Keys.Right, "ArrowRight"}, {Keys.Up, "ArrowUp"}, {Keys.Down, "ArrowDown"},
            {Keys.Home, "Home"}, {Keys.End, "End"}, {Keys.Escape, "Escape"}}

        Private _browser As Process
        Private _cdp As DevToolsConnection
        Private _frame As Bitmap
        Private _clicks As Integer = 1

        ''' <summary>Nothing until EnsureCoreWebView2Async has finished.</summary>
        Public ReadOnly Property CoreWebView2 As CoreWebView2

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
        End Sub

        Public Async Function EnsureCoreWebView2Async(Optional env As CoreWebView2Environment = Nothing) As Task
            ' A second call returns at once, whatever env it is given, and no
            ' CoreWebView2InitializationCompleted event is ever raised. WebView2 throws
            ' ArgumentException when a later call passes a different environment.
            If _CoreWebView2 IsNot Nothing Then Return
            If env Is Nothing Then env = Await CoreWebView2Environment.CreateAsync()
            ' Without a user data folder, the profile goes to a temp folder for this process.
            ' WebView2 defaults to a folder beside the executable, named after it with .WebView2
            ' added.
            Dim profile = If(env.UserDataFolder, Path.Combine(Path.GetTempPath(), "WebView2-" & Process.GetCurrentProcess().Id))
            Directory.CreateDirectory(profile)
            Dim portFile = Path.Combine(profile, "DevToolsActivePort")
            File.Delete(portFile)
            Dim args = "--headless --remote-debugging-port=0 --user-data-dir=""" & profile & """ --disable-gpu --no-first-run" &
                       " --disable-background-networking --disable-component-update --disable-sync"
            If Environment.UserName = "root" Then args &= " --no-sandbox"
            Dim exe = If(env.BrowserExecutableFolder Is Nothing, "chromium", Path.Combine(env.BrowserExecutableFolder, "chromium"))
            _browser = Process.Start(New ProcessStartInfo(exe, args & " about:blank") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' The browser's own chatter is read and dropped, so that a full pipe never stops it.
            _browser.BeginOutputReadLine()
            _browser.BeginErrorReadLine()

            ' The browser writes its port, then its WebSocket path, into DevToolsActivePort.
            Dim lines As String() = {}
            While lines.Length < 2
                If _browser.HasExited Then Throw New InvalidOperationException("chromium stopped with exit code " & _browser.ExitCode)
                Await Task.Delay(100)
                If File.Exists(portFile) Then lines = File.ReadAllLines(portFile)
            End While
            _cdp = New DevToolsConnection()
            AddHandler _cdp.EventReceived, AddressOf OnDevToolsEvent
            Await _cdp.ConnectAsync("ws://127.0.0.1:" & lines(0) & lines(1))

            Dim page As JsonNode = Nothing
            While page Is Nothing
                Dim targets = Await _cdp.Send("Target.getTargets")
                page = targets("targetInfos").AsArray().FirstOrDefault(Function(t) t("type").GetValue(Of String)() = "page")
                If page Is Nothing Then Await Task.Delay(100)
            End While
            Dim targetId = page("targetId").GetValue(Of String)()
            Dim attached = Await _cdp.Send("Target.attachToTarget", New JsonObject From {{"targetId", targetId}, {"flatten", True}})
            _cdp.SessionId = attached("sessionId").GetValue(Of String)()

            Dim core As New CoreWebView2(_cdp, Me, env, targetId)
            Await core.InitAsync()
            Await SetViewport()
            Await _cdp.Send("Page.startScreencast", New JsonObject From {{"format", "jpeg"}, {"quality", 90}})
            _CoreWebView2 = core
        End Function

        ''' <summary>The page's viewport follows the control's client size.</summary>
        Private Function SetViewport() As Task
            Return _cdp.Send("Emulation.setDeviceMetricsOverride", New JsonObject From {
                {"width", Math.Max(1, ClientSize.Width)}, {"height", Math.Max(1, ClientSize.Height)},
                {"deviceScaleFactor", 1}, {"mobile", False}})
        End Function

        Private Sub OnDevToolsEvent(method As String, p As JsonObject)
            If method <> "Page.screencastFrame" Then Return
            _cdp.Send("Page.screencastFrameAck", New JsonObject From {{"sessionId", p("sessionId").GetValue(Of Integer)()}})
            Dim frame As Bitmap
            Using ms As New MemoryStream(Convert.FromBase64String(p("data").GetValue(Of String)())), img = Image.FromStream(ms)
                frame = New Bitmap(img)
            End Using
            BeginInvoke(New Action(Sub()
                                       Dim old = _frame
                                       _frame = frame
                                       If old IsNot Nothing Then old.Dispose()
                                       Invalidate()
                                   End Sub))
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(BackColor)
            If _frame IsNot Nothing Then e.Graphics.DrawImageUnscaled(_frame, 0, 0)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            If _CoreWebView2 IsNot Nothing Then SetViewport()
        End Sub

        Private Sub SendMouse(type As String, e As MouseEventArgs, clicks As Integer, Optional deltaY As Integer = 0)
            If _CoreWebView2 Is Nothing Then Return
            Dim button = If(e.Button = MouseButtons.Left, "left", If(e.Button = MouseButtons.Right, "right", If(e.Button = MouseButtons.Middle, "middle", "none")))
            _cdp.Send("Input.dispatchMouseEvent", New JsonObject From {
                {"type", type}, {"x", e.X}, {"y", e.Y}, {"button", button}, {"clickCount", clicks},
                {"deltaX", 0}, {"deltaY", deltaY}})
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            SendMouse("mouseMoved", e, 0)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Focus()
            _clicks = Math.Max(1, e.Clicks)
            SendMouse("mousePressed", e, _clicks)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            SendMouse("mouseReleased", e, _clicks)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            SendMouse("mouseWheel", e, 0, -e.Delta)
        End Sub

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Return True
        End Function

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If _CoreWebView2 IsNot Nothing AndAlso Not Char.IsControl(e.KeyChar) Then
                _cdp.Send("Input.insertText", New JsonObject From {{"text", e.KeyChar.ToString()}})
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim key As String = Nothing
            ' Only the keys in KeyNames are sent as key events, with Shift as the only modifier.
            ' Other keys reach the page only as text through OnKeyPress, which drops control
            ' characters, so Ctrl and Alt shortcuts never arrive, unlike in WebView2.
            If _CoreWebView2 Is Nothing OrElse Not KeyNames.TryGetValue(e.KeyCode, key) Then Return
            For Each type In {"keyDown", "keyUp"}
                Dim ev As New JsonObject From {{"type", type}, {"key", key}, {"code", key}, {"modifiers", If(e.Shift, 8, 0)},
                                               {"windowsVirtualKeyCode", CInt(e.KeyCode)}, {"nativeVirtualKeyCode", CInt(e.KeyCode)}}
                If type = "keyDown" AndAlso key = "Enter" Then ev("text") = vbCr
                _cdp.Send("Input.dispatchKeyEvent", ev)
            Next
        End Sub

        ''' <summary>Chromium ends with the control.</summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _browser IsNot Nothing Then
                Try
                    If _cdp IsNot Nothing Then _cdp.Send("Browser.close", Nothing, True).Wait(2000)
                Catch
                End Try
                Try
                    If Not _browser.WaitForExit(3000) Then _browser.Kill()
                Catch
                End Try
                _browser = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
