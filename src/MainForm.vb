' Builds the borderless main window and holds the state the other partial files share: the
' WebView2 control, the font library, the scan token source and the data folder. Post is the route
' for host-to-page messages: it serialises each payload with camelCase names and queues it on the
' UI thread. OnFontRequested serves font bytes for requests to the font host, keyed by face id.
' WndProc turns a thin band along the client edges into resize borders. Small helpers read request
' fields with fixed defaults.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' The main window. Hosts the whole UI inside a WebView2 control occupying the entire client area.
''' The page talks to the host through web messages, and font files reach the page through the
''' host's own intercepted font host.
''' </summary>
Partial Public Class MainForm
    Inherits Form

    Private ReadOnly _webView As New WebView2()
    Private ReadOnly _library As New FontLibrary()
    ''' <summary>
    ''' CamelCase naming makes .NET properties such as FilesSeen arrive on the page as filesSeen.
    ''' </summary>
    Private ReadOnly _json As New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase}
    ''' <summary>
    ''' Replaced by RunScan for each scan. It is cancelled by a new scan, by cancel-scan and on
    ''' closing.
    ''' </summary>
    Private _scanCts As CancellationTokenSource
    Private _dataDir As String
    Private _portable As Boolean
    Private _feedback As FeedbackService

    ''' <summary>
    ''' Width in pixels of the band along each client edge that WndProc reports as a resize border.
    ''' </summary>
    Private Const ResizeBorder As Integer = 6
    Private Const UiHost As String = "appassets.fontpreviewerpp"
    Private Const FontHost As String = "fontfiles.fp"
    Private Const AppVersion As String = "1.0.0"

    Public Sub New()
        Text = "Font Previewer++"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1480, 900)
        MinimumSize = New Size(1100, 660)
        BackColor = ColorTranslator.FromHtml("#0a0e1a")

        Dim ico = Path.Combine(AppContext.BaseDirectory, "Assets", "app.ico")
        If File.Exists(ico) Then Icon = New Icon(ico)

        ' Portable mode is opt-in via a portable.txt marker sitting next to the exe; its data is
        ' then kept inside the app folder.
        _portable = File.Exists(Path.Combine(AppContext.BaseDirectory, "portable.txt"))
        _dataDir = If(_portable,
                      Path.Combine(AppContext.BaseDirectory, "Data"),
                      Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                   "Garralia", "FontPreviewerPP"))
        ' Created up front so that settings.json, the WebView2 user data and the feedback service
        ' have a folder to write to.
        Directory.CreateDirectory(_dataDir)

        _feedback = New FeedbackService(_dataDir, Nothing)

        _webView.Dock = DockStyle.Fill
        Controls.Add(_webView)

        AddHandler Load, AddressOf MainForm_Load
        AddHandler Resize, AddressOf MainForm_Resize
        ' Closing cancels a running scan so that its later posts are skipped.
        AddHandler FormClosing, Sub()
                                    If _scanCts IsNot Nothing Then _scanCts.Cancel()
                                End Sub
    End Sub

#Region "Custom font resource host — the path fonts reach the page"

    Private Sub OnFontRequested(sender As Object, e As CoreWebView2WebResourceRequestedEventArgs)
        Try
            ' URL path is the local face id ("/4217"). Unknown ids get a 404.
            Dim uri As New Uri(e.Request.Uri)
            Dim id As Integer
            ' A path that is not an integer leaves Response unset, so WebView2 handles the request
            ' itself instead of getting a 404 here.
            If Not Integer.TryParse(uri.AbsolutePath.Trim("/"c), id) Then Return
            Dim face = _library.GetFace(id)
            If face Is Nothing OrElse Not File.Exists(face.Path) Then
                e.Response = _webView.CoreWebView2.Environment.CreateWebResourceResponse(Nothing, 404, "Not Found", "Access-Control-Allow-Origin: *")
                Return
            End If
            Dim stream As Stream
            ' A non-negative CollectionIndex marks a face inside a collection file, and the bytes
            ' from SfntFont.ExtractFace are served from memory. A standalone file is streamed from
            ' disk, with sharing that lets other programs write to or delete it meanwhile.
            If face.CollectionIndex >= 0 Then
                stream = New MemoryStream(SfntFont.ExtractFace(face.Path, face.CollectionIndex))
            Else
                stream = New FileStream(face.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            End If
            ' Every response, including the error ones, carries Access-Control-Allow-Origin: * so
            ' the page's cross-origin font loads are not blocked. Served fonts are cached for 600
            ' seconds.
            e.Response = _webView.CoreWebView2.Environment.CreateWebResourceResponse(
                stream, 200, "OK", "Content-Type: font/ttf" & vbCrLf & "Access-Control-Allow-Origin: *" & vbCrLf & "Cache-Control: max-age=600")
        Catch ex As Exception
            e.Response = _webView.CoreWebView2.Environment.CreateWebResourceResponse(Nothing, 500, "Error", "Access-Control-Allow-Origin: *")
        End Try
    End Sub

#End Region

#Region "JS bridge — host → page events (always marshalled to the UI thread)"

    Private Sub Post(payload As Object)
        ' Messages posted before the WebView is ready are dropped, not queued.
        If _webView.CoreWebView2 Is Nothing Then Return
        ' Serialising on the calling thread fixes the payload's contents at the moment of the
        ' call, before the queued post runs.
        Dim msg = JsonSerializer.Serialize(payload, _json)
        ' Scan progress arrives from a worker thread, and the WebView may only be called on the UI
        ' thread. Every post is queued there with BeginInvoke, so worker posts keep their order
        ' with the UI thread's own.
        BeginInvoke(Sub() _webView.CoreWebView2.PostWebMessageAsString(msg))
    End Sub

#End Region

#Region "Hosts the page may open in the default browser (allow-list)"

    ''' <summary>
    ''' Matches a host case-insensitively, either exactly or as a subdomain of an entry. The leading
    ''' dot means "x.b.example" matches "b.example" but "xb.example" does not.
    ''' </summary>
    Private Shared Function IsAllowedHost(h As String) As Boolean
        h = h.ToLowerInvariant()
        Dim allowedHosts As String() = {"studio-one.example", "author-site.example", "company-store.example"}
        For Each allowed In allowedHosts
            If h = allowed OrElse h.EndsWith("." & allowed) Then Return True
        Next
        Return False
    End Function

#End Region

    ''' <summary>
    ''' A missing or non-string property reads as "", never Nothing, so callers need no null check.
    ''' </summary>
    Private Shared Function [Str](el As JsonElement, name As String) As String
        Dim p As JsonElement
        Return If(el.TryGetProperty(name, p) AndAlso p.ValueKind = JsonValueKind.[String], p.GetString(), "")
    End Function

    ''' <summary>
    ''' Only a JSON true gives True. A string "true" or the number 1 gives False.
    ''' </summary>
    Private Shared Function Bool(el As JsonElement, name As String) As Boolean
        Dim p As JsonElement
        Return el.TryGetProperty(name, p) AndAlso p.ValueKind = JsonValueKind.[True]
    End Function

    ''' <summary>
    ''' A missing, non-numeric, fractional or out-of-range value gives 0.
    ''' </summary>
    Private Shared Function [Int](el As JsonElement, name As String) As Integer
        Dim p As JsonElement, v As Integer
        Return If(el.TryGetProperty(name, p) AndAlso p.ValueKind = JsonValueKind.Number AndAlso p.TryGetInt32(v), v, 0)
    End Function

    Private Sub MainForm_Resize(sender As Object, e As EventArgs)
        If _webView.CoreWebView2 IsNot Nothing Then
            ' Posted on every resize, including drag-resizing, with whether the window is now
            ' maximised.
            Post(New With {.type = "window-state", .maximized = (WindowState = FormWindowState.Maximized)})
        End If
    End Sub

#Region "Window chrome — borderless, resizable via WM_NCHITTEST in WndProc"

    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    Private Const WM_NCHITTEST As Integer = &H84
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Hit-testing is changed only in the normal state, so a maximised or minimised window has
        ' no resize edges.
        If m.Msg = WM_NCHITTEST AndAlso WindowState = FormWindowState.Normal Then
            MyBase.WndProc(m)
            ' The default result is kept unless it is HTCLIENT, so only points Windows already
            ' places in the client area are re-examined.
            If CInt(m.Result) <> HTCLIENT Then Return
            ' lParam packs signed 16-bit screen coordinates, x in the low word and y in the next.
            ' The shifts sign-extend them, so an x word of 0xFFF6 on a monitor left of the primary
            ' becomes -10.
            Dim screen = New Point(CInt((m.LParam.ToInt64() << 48) >> 48), CInt((m.LParam.ToInt64() << 32) >> 48))
            Dim c = PointToClient(screen)
            Dim nearL = c.X <= ResizeBorder, nearR = c.X >= ClientSize.Width - ResizeBorder
            Dim nearT = c.Y <= ResizeBorder, nearB = c.Y >= ClientSize.Height - ResizeBorder
            ' Corners are tested before edges, so a point within 6 pixels of both the top and the
            ' left, such as client (3, 3), gives HTTOPLEFT.
            If nearT AndAlso nearL Then m.Result = CType(HTTOPLEFT, IntPtr) : Return
            If nearT AndAlso nearR Then m.Result = CType(HTTOPRIGHT, IntPtr) : Return
            If nearB AndAlso nearL Then m.Result = CType(HTBOTTOMLEFT, IntPtr) : Return
            If nearB AndAlso nearR Then m.Result = CType(HTBOTTOMRIGHT, IntPtr) : Return
            If nearL Then m.Result = CType(HTLEFT, IntPtr) : Return
            If nearR Then m.Result = CType(HTRIGHT, IntPtr) : Return
            If nearT Then m.Result = CType(HTTOP, IntPtr) : Return
            If nearB Then m.Result = CType(HTBOTTOM, IntPtr) : Return
            ' Interior points keep HTCLIENT, so the mouse reaches the WebView.
            Return
        End If
        MyBase.WndProc(m)
    End Sub

#End Region

End Class
