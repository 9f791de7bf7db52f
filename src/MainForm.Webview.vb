' Creates the WebView2 environment with its user data kept under the app's data folder, then
' switches off browser features. It maps the bundled WebUI folder to a virtual host and routes
' requests for the font host to OnFontRequested. Page messages go to OnWebMessage, and then the UI
' page is loaded. If the runtime cannot be created, an error box is shown and the form closes
' before any handler is attached.
Imports System.IO
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class MainForm

#Region "WebView2 setup, sandbox settings and the custom font resource host"

    Private Async Sub MainForm_Load(sender As Object, e As EventArgs)
        Dim env As CoreWebView2Environment
        Try
            env = Await CoreWebView2Environment.CreateAsync(Nothing, Path.Combine(_dataDir, "WebView2"))
            Await _webView.EnsureCoreWebView2Async(env)
        Catch ex As Exception
            MessageBox.Show("Font Previewer++ needs the Microsoft WebView2 Runtime (included with Windows 11 and current " &
                            "Microsoft Edge)." & vbCrLf & vbCrLf & ex.Message, "Font Previewer++", MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Close()
            Return
        End Try

        Dim core = _webView.CoreWebView2
        core.Settings.AreDevToolsEnabled = False
        core.Settings.AreDefaultContextMenusEnabled = False
        core.Settings.IsStatusBarEnabled = False

        ' Trusted UI content: served from disk WITHOUT web-security semantics (so the extended
        ' chars in the bundled glyph fonts render).
        core.SetVirtualHostNameToFolderMapping(UiHost, Path.Combine(AppContext.BaseDirectory, "WebUI"), CoreWebView2HostResourceAccessKind.Allow)

        ' Font files from the user's local library are served through this one filtered,
        ' intercepted host.
        core.AddWebResourceRequestedFilter("https://" & FontHost & "/*", CoreWebView2WebResourceContext.All)
        AddHandler core.WebResourceRequested, AddressOf OnFontRequested

        AddHandler core.WebMessageReceived, AddressOf OnWebMessage
        ' Every new-window request is marked handled, so no popup window is created. Links leave
        ' the app only through open-url.
        AddHandler core.NewWindowRequested, Sub(s, a) a.Handled = True
        core.Navigate("https://" & UiHost & "/index.html")
    End Sub

#End Region

End Class
