Imports System.Net
Imports System.Net.Sockets

''' <summary>The feedback server stand-in, run by mono on a loopback port.</summary>
Public Class FeedbackServerProcess
    Implements IDisposable

    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Each instance stores into its own fresh temporary folder, so lines stored during one test
    ''' never show up in another.
    ''' </summary>
    Public ReadOnly Store As String = Path.Combine(NewFolder(), "store.jsonl")
    Private _process As Process

    Public Sub New(Optional port As Integer = 0)
        ' Zero picks a free port, while passing a known port lets a later instance listen at the
        ' same Url as an earlier one.
        Me.Port = If(port = 0, FreePort(), port)
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    ''' <summary>
    ''' Binding to port 0 makes the system choose an unused loopback port, which is read back and
    ''' then released at once.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>Starts the server and waits until it takes connections.</summary>
    Public Function Start() As FeedbackServerProcess
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FeedbackServer.exe")
        _process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & Port & " """ & Store & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Polls up to 100 times, 100 ms apart (about 10 s); a refused connection raises
        ' SocketException until the server listens, and the first accepted connection is closed
        ' straight away.
        For i = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return Me
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("The feedback server stand-in did not start")
    End Function

    Public Function StoredLines() As String()
        ' A store file that was never written reads as no lines, so tests can assert that nothing
        ' arrived.
        Return If(File.Exists(Store), File.ReadAllLines(Store), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _process IsNot Nothing AndAlso Not _process.HasExited Then _process.Kill()
    End Sub
End Class
