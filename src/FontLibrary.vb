Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

''' <summary>Outcome of one Scan.</summary>
Public Class ScanStats
    Public Property FilesSeen As Integer
    Public Property FacesRead As Integer
    Public Property Unsupported As Integer
    Public Property Failed As Integer
    Public Property FailedFiles As New List(Of String)
    Public Property Cancelled As Boolean
End Class

''' <summary>
''' Holds every parsed face and lets the rest of the app ask questions.
''' Scan work is file reading + binary parsing and runs off the UI thread.
''' </summary>
Public Class FontLibrary

    Private ReadOnly _faces As New Dictionary(Of Integer, FaceInfo)
    Private _nextId As Integer = 1
    Private ReadOnly _lock As New Object()

    ''' <summary>The file extensions treated as fonts.</summary>
    Public Shared ReadOnly FontExtensions As String() =
        {".ttf", ".otf", ".ttc", ".otc", ".ttf1"}

    ''' <summary>The Windows font folders that exist on this machine.</summary>
    Public Shared Function SystemFontFolders() As List(Of String)
        Dim dirs As New List(Of String)
        Dim windows = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        ' An empty path means the folder is unavailable; folders that do not exist are
        ' filtered out below.
        If windows <> "" Then dirs.Add(Path.Combine(windows, "Fonts"))
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If local <> "" Then dirs.Add(Path.Combine(local, "Microsoft", "Windows", "Fonts"))
        Return dirs.Where(Function(p) Directory.Exists(p)).ToList()
    End Function

    ''' <summary>Thread-safe face lookup.</summary>
    Public Function GetFace(id As Integer) As FaceInfo
        SyncLock _lock
            Dim f As FaceInfo = Nothing
            If _faces.TryGetValue(id, f) Then Return f
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>Lists font files by extension, never failing on access problems.</summary>
    Public Shared Function EnumerateFontFiles(folder As String, recursive As Boolean,
                                             ct As CancellationToken) As List(Of String)
        Dim result As New List(Of String)
        ' Hidden and system files are listed too. An inaccessible folder ends the listing, and
        ' the files found before it are kept.
        Try
            For Each f In Directory.EnumerateFiles(folder, "*", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                ' On cancel the partial list is returned; the cancelled token then stops the
                ' parallel read in Scan.
                If ct.IsCancellationRequested Then Exit For
                Dim ext = Path.GetExtension(f).ToLowerInvariant()
                If FontExtensions.Contains(ext) Then result.Add(f)
            Next
        Catch
        End Try
        Return result
    End Function

    ''' <summary>Replaces the whole face set with everything found under the given folders.</summary>
    Public Function Scan(includeSystem As Boolean, folders As IEnumerable(Of String),
                         recursive As Boolean,
                         progress As Action(Of Integer, Integer, String),
                         ct As CancellationToken) As ScanStats
        ' Clear synchronously so a Rescan that starts before the thread
        ' fires its first real statement cannot race and double the set.
        SyncLock _lock
            _faces.Clear()
            _nextId = 1
        End SyncLock

        Dim sysFolders = SystemFontFolders()

        ' Pass 1: gather the file list cheaply, before any parsing.
        Dim files As New List(Of Tuple(Of String, Boolean)) ' path, installed
        ' Case-insensitive, so a chosen folder overlapping the system folders or another
        ' chosen folder does not read a file twice. System files are added first and keep
        ' Installed = True.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If includeSystem Then
            For Each sf In sysFolders
                For Each f In EnumerateFontFiles(sf, False, ct)
                    If seen.Add(f) Then files.Add(Tuple.Create(f, True))
                Next
            Next
        End If
        For Each fd In If(folders, Enumerable.Empty(Of String)())
            If String.IsNullOrWhiteSpace(fd) OrElse Not Directory.Exists(fd) Then Continue For
            For Each f In EnumerateFontFiles(fd, recursive, ct)
                ' A file found through a chosen folder still counts as installed when its path
                ' lies under a system font folder.
                If seen.Add(f) Then files.Add(Tuple.Create(f, IsUnderAny(f, sysFolders)))
            Next
        Next

        Dim stats As New ScanStats With {.FilesSeen = files.Count}
        Dim done As Integer = 0
        ' Keyed by file index so pass 2 can merge in file order, whatever order the workers
        ' finish in.
        Dim bagByIndex As New ConcurrentDictionary(Of Integer, List(Of FaceInfo))
        Dim failedBag As New ConcurrentBag(Of String)
        Dim unsupported As Integer = 0
        Dim failed As Integer = 0

        Try
            Dim opts As New ParallelOptions With {
                .MaxDegreeOfParallelism = Math.Max(2, Math.Min(6, Environment.ProcessorCount)),
                .CancellationToken = ct
            }
            Parallel.For(0, files.Count, opts, Sub(i)
                Dim list = SfntFont.ReadFaces(files(i).Item1)
                For Each f In list
                    f.Installed = files(i).Item2
                Next
                bagByIndex(i) = list
                Dim d = Interlocked.Increment(done)
                ' Reports on every 8th completion and on the last one, and runs on worker
                ' threads. The path shown is from whichever file finished, not necessarily the
                ' highest index.
                If progress IsNot Nothing AndAlso (d Mod 8 = 0 OrElse d = files.Count) Then
                    progress(d, files.Count, files(i).Item1)
                End If
            End Sub)
        Catch ex As OperationCanceledException
            ' Files finished before the cancel stay in bagByIndex and are still merged below;
            ' indices never read are skipped.
            stats.Cancelled = True
        End Try

        ' Pass 2: merge in original file order and assign stable ids.
        SyncLock _lock
            For i = 0 To files.Count - 1
                Dim list As List(Of FaceInfo) = Nothing
                If bagByIndex.TryGetValue(i, list) Then
                    For Each f In list
                        If Not String.IsNullOrEmpty(f.ErrorText) Then
                            ' Errors starting with "WOFF" count as unsupported, not failed,
                            ' and stay out of FailedFiles; no face with an error gets an id or
                            ' a place in the set.
                            If f.ErrorText.StartsWith("WOFF") Then
                                unsupported += 1
                            Else
                                failed += 1
                                failedBag.Add(f.Path & " - " & f.ErrorText)
                            End If
                        Else
                            f.Id = _nextId
                            _nextId += 1
                            _faces(f.Id) = f
                        End If
                    Next
                End If
            Next
            stats.FacesRead = _faces.Count
        End SyncLock

        stats.Unsupported = unsupported
        stats.Failed = failed
        ' Failed counts every failure, but only 50 messages are kept; the bag promises no
        ' order, so they need not be the first 50 in file order.
        stats.FailedFiles = failedBag.Take(50).ToList()
        Return stats
    End Function

    ''' <summary>Snapshot of all faces in stable id order.</summary>
    Public Function AllFaces() As List(Of FaceInfo)
        SyncLock _lock
            ' Ids are handed out in file order, so this is also file order.
            Return _faces.Values.OrderBy(Function(f) f.Id).ToList()
        End SyncLock
    End Function

    Private Shared Function IsUnderAny(p As String, dirs As List(Of String)) As Boolean
        For Each d In dirs
            If p.StartsWith(d & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Computes SHA256 for every face, but only for files whose byte size
    ''' appears more than once (the only files dedup can ever touch).
    ''' </summary>
    Public Function HashCandidates(ct As CancellationToken,
                                   progress As Action(Of Integer, Integer)) As Dictionary(Of String, String)
        Dim bySize As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        For Each f In AllFaces()
            ' A collection file yields several faces with one path; only one size entry is
            ' kept per file.
            If Not bySize.ContainsKey(f.Path) Then bySize(f.Path) = f.FileSize
        Next
        ' Only sizes held by more than one file are hashed: sizes 100, 100 and 200 give two
        ' candidates.
        Dim candidates = bySize.
            GroupBy(Function(kv) kv.Value).
            Where(Function(g) g.Count() > 1).
            SelectMany(Function(g) g.Select(Function(kv) kv.Key)).
            ToList()

        Dim hashes As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim done As Integer = 0
        Try
            Parallel.ForEach(candidates,
                New ParallelOptions With {.MaxDegreeOfParallelism = 3, .CancellationToken = ct},
                Sub(p)
                    Try
                        ' Sharing read, write and delete lets hashing open files another
                        ' process still holds.
                        Using fs = New FileStream(p, FileMode.Open, FileAccess.Read,
                                                  FileShare.ReadWrite Or FileShare.Delete)
                            Using sha = System.Security.Cryptography.SHA256.Create()
                                hashes(p) = BitConverter.ToString(sha.ComputeHash(fs)).
                                    Replace("-", "").ToLowerInvariant()
                            End Using
                        End Using
                    Catch
                    End Try
                    ' Unreadable files get no hash but still advance progress, so the count
                    ' reaches the total.
                    Dim d = Interlocked.Increment(done)
                    If progress IsNot Nothing Then progress(d, candidates.Count)
                End Sub)
        Catch ex As OperationCanceledException
        End Try
        ' After a cancel this holds only the hashes finished so far.
        Return New Dictionary(Of String, String)(hashes, StringComparer.OrdinalIgnoreCase)
    End Function

End Class
