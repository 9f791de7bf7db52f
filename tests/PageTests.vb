Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports FontPreviewerPP

''' <summary>
''' The program as Program.Main starts it, in portable mode (a portable.txt beside the tests), with
''' the feedback server stand-in behind FONTPREVIEWERPP_FEEDBACK_URL.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' This is started as a field initializer, before the constructor body runs, so its Url already
    ''' exists when the environment variable is set.
    ''' </summary>
    Public ReadOnly Feedback As FeedbackServerProcess = New FeedbackServerProcess().Start()
    Public ReadOnly DataDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
    Public ReadOnly Window As Form
    Public ReadOnly Core As CoreWebView2
    ''' <summary>
    ''' Invokes the assembly's entry point on its own thread; the constructor makes that thread STA
    ''' before starting it, as WinForms and WebView2 need.
    ''' </summary>
    Private ReadOnly _ui As New Thread(Sub() GetType(MainForm).Assembly.EntryPoint.Invoke(Nothing, Nothing))

    Public Sub New()
        ' An empty portable.txt beside the tests puts the program in portable mode, so it keeps
        ' its data in DataDir.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "portable.txt"), "")
        ' Deleting DataDir first means settings and feedback state from an earlier run are not
        ' loaded.
        If Directory.Exists(DataDir) Then Directory.Delete(DataDir, True)
        Environment.SetEnvironmentVariable("FONTPREVIEWERPP_FEEDBACK_URL", Feedback.Url)
        _ui.SetApartmentState(ApartmentState.STA)
        _ui.Start()
        ' Polls up to 300 times, 200 ms apart (about 60 s), until the main form exists and its
        ' WebView2 has a CoreWebView2; either can still be missing on early passes, hence the
        ' null-conditional.
        For i = 1 To 300
            Window = Application.OpenForms.OfType(Of MainForm)().FirstOrDefault()
            Core = Window?.Controls.OfType(Of WebView2)().Single().CoreWebView2
            If Core IsNot Nothing Then Return
            Thread.Sleep(200)
        Next
        Throw New TimeoutException("The program's page did not start")
    End Sub

    ''' <summary>Runs the script in the page and gives its result as a .NET value.</summary>
    Public Async Function Run(script As String) As Task(Of String)
        ' ExecuteScriptAsync answers in JSON, so strings arrive quoted; deserializing and then
        ' calling ToString gives plain text, e.g. a count of 0 becomes "0" and a status of 404
        ' becomes "404".
        Return JsonSerializer.Deserialize(Of Object)(Await Core.ExecuteScriptAsync(script))?.ToString()
    End Function

    ''' <summary>Waits up to 30 s for a JavaScript condition to hold in the page.</summary>
    Public Async Function WaitUntil(condition As String) As Task
        For i = 1 To 150
            Try
                ' The double negation turns any JavaScript value into a boolean, so the reply is
                ' exactly "true" once the condition holds.
                If Await Core.ExecuteScriptAsync("!!(" & condition & ")") = "true" Then Return
            Catch ex As InvalidOperationException
                ' A page reloading meanwhile answers "Inspected target navigated or closed".
            End Try
            ' 150 tries, 200 ms apart, make up the 30 s limit.
            Await Task.Delay(200)
        Next
        Assert.Fail("Still false after 30 s: " & condition)
    End Function

    ''' <summary>Scans the folder from the page and waits until its faces have their fonts.</summary>
    Public Async Function Scan(folder As String, faces As Integer) As Task
        ' Waiting for the version text makes sure the page is up before its settings are changed.
        Await WaitUntil("document.getElementById('version').textContent")
        ' Serializing the folder gives a quoted JavaScript string with any backslashes escaped;
        ' installed fonts are left out so that only the folder's faces appear.
        Await Run("settings.folders = [" & JsonSerializer.Serialize(folder) & "]; settings.includeInstalled = false; document.getElementById('scan').click()")
        ' The count must reach the expected number of faces, each row carrying the loaded class.
        Await WaitUntil("document.querySelectorAll('#faces tbody tr.loaded').length === " & faces)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form belongs to the UI thread, so Close is marshalled there; the join below then
        ' waits up to 20 s for that thread to finish.
        Window.Invoke(New Action(AddressOf Window.Close))
        _ui.Join(20000)
        Feedback.Dispose()
    End Sub
End Class

''' <summary>
''' One ProgramFixture is shared by every test in this class, so all of them run against the same
''' program, page and feedback server.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of ProgramFixture)

    Private ReadOnly App As ProgramFixture

    Public Sub New(app As ProgramFixture)
        Me.App = app
    End Sub

    <Fact>
    Public Async Function HelloAndSaveSettings_RestoreThePageAfterAReload() As Task
        Await App.WaitUntil("document.getElementById('version').textContent === '1.0.0'")
        ' The data folder the page shows must be the portable one beside the tests.
        Assert.Equal(App.DataDir, Await App.Run("document.getElementById('data-dir').textContent"))
        Await App.Run("const box = document.getElementById('sample-text'); box.value = 'Round trip'; box.dispatchEvent(new Event('input'))")
        ' Polls up to 50 times, 100 ms apart, until settings.json holds the typed text, so the
        ' reload happens only after the save has reached the disk.
        For i = 1 To 50
            If File.Exists(Path.Combine(App.DataDir, "settings.json")) AndAlso File.ReadAllText(Path.Combine(App.DataDir, "settings.json")).Contains("Round trip") Then Exit For
            Await Task.Delay(100)
        Next
        Await App.Run("location.reload()")
        ' After the reload, the box can show the text only if it came back from the saved
        ' settings.
        Await App.WaitUntil("document.getElementById('sample-text').value === 'Round trip'")
    End Function

    <Fact>
    Public Async Function Scan_ShowsEachFaceInItsOwnFont() As Task
        Dim dir = NewFolder()
        File.Copy(Sans, Path.Combine(dir, "sans.ttf"))
        File.Copy(Mono, Path.Combine(dir, "mono.ttf"))
        Await App.Scan(dir, 2)
        ' Sorted and then reversed, "DejaVu Sans Mono" comes before "DejaVu Sans", and join()
        ' separates them with commas by default.
        Assert.Equal("DejaVu Sans Mono,DejaVu Sans", Await App.Run("[...document.querySelectorAll('#faces tbody tr')].map(r => r.cells[0].textContent).sort().reverse().join()"))
        Assert.Equal("2 files, 2 faces, 0 unsupported, 0 failed", Await App.Run("document.getElementById('scan-status').textContent"))
    End Function

    <Fact>
    Public Async Function Validate_ChecksTheSelectedFaceAndAnswersAnUnknownId() As Task
        Dim dir = NewFolder()
        File.Copy(Sans, Path.Combine(dir, "sans.ttf"))
        Await App.Scan(dir, 1)
        ' Clicking the first row selects the only face before validation is asked for.
        Await App.Run("document.querySelector('#faces tbody tr').click(); document.getElementById('validate').click()")
        Await App.WaitUntil("document.querySelectorAll('#checks tr').length > 5")
        Assert.Equal("pass", Await App.Run("document.querySelector('#checks tr td').textContent"))
        Assert.Equal("0", Await App.Run("document.querySelectorAll('#checks td.fail').length"))

        ' The listener is added before the message is posted so the reply can't be missed; reqId
        ' picks out that reply from other messages.
        Await App.Run("window.unknownFace = null; chrome.webview.addEventListener('message', e => { const m = JSON.parse(e.data); if (m.reqId === 'unknown') unknownFace = m.checks[0]; });" &
                      "chrome.webview.postMessage({ type: 'validate', faceId: 99999, reqId: 'unknown' })")
        Await App.WaitUntil("window.unknownFace")
        Assert.Equal("fail: Font is not in the current library", Await App.Run("unknownFace.result + ': ' + unknownFace.detail"))
    End Function

    <Fact>
    Public Async Function FontHost_AnswersAnUnknownIdWith404() As Task
        Await App.WaitUntil("document.getElementById('version').textContent")
        ' The status is stored on success and the error text on failure, so the wait below ends
        ' either way.
        Await App.Run("window.fontStatus = null; fetch('https://fontfiles.fp/99999').then(r => fontStatus = r.status, e => fontStatus = String(e))")
        Await App.WaitUntil("window.fontStatus !== null")
        Assert.Equal("404", Await App.Run("fontStatus"))
    End Function

    <Fact>
    Public Async Function Register_IsRecordedByTheFeedbackServer() As Task
        Await App.WaitUntil("document.getElementById('version').textContent")
        Await App.Run("document.getElementById('reg-name').value = 'Page Tester'; document.getElementById('reg-email').value = 'tester@example.org'; document.getElementById('reg-send').click()")
        Await App.WaitUntil("document.getElementById('feedback-result').textContent.startsWith('Registration: sent')")
        ' Single holds only while this is the one registration the shared server receives within
        ' this class.
        Assert.Contains("tester@example.org", App.Feedback.StoredLines().Single())
        Assert.Contains("Registered: yes", Await App.Run("document.getElementById('feedback-state').textContent"))
    End Function

End Class
