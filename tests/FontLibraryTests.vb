Imports System.Threading
Imports FontPreviewerPP

Public Class FontLibraryTests

    <Fact>
    Public Sub Scan_CountsFacesUnsupportedAndFailedFiles()
        Dim dir = NewFolder()
        File.Copy(Sans, Path.Combine(dir, "sans.ttf"))
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        File.Copy(Mono, Path.Combine(dir, "sub", "mono.ttf"))
        ' The four-byte header is not a TrueType/OpenType one; this is the file the scan counts as
        ' unsupported.
        WriteFile(Path.Combine(dir, "web.ttf"), BigEndian(4, &H774F4632L, 0, 0))
        Dim garbage = WriteFile(Path.Combine(dir, "garbage.ttf"), Text.Encoding.ASCII.GetBytes("garbage, not a font"))
        WriteFile(Path.Combine(dir, "readme.txt"), {1, 2, 3})

        Dim library As New FontLibrary()
        ' The sub-folder lies inside the first folder too, and its file is read once.
        Dim stats = library.Scan(False, {dir, Path.Combine(dir, "sub")}, True, Nothing, CancellationToken.None)

        ' Four means sans, mono, web and garbage, so readme.txt is not counted, and mono is taken
        ' once even though both folders reach it.
        Assert.Equal(4, stats.FilesSeen)
        Assert.Equal(2, stats.FacesRead)
        Assert.Equal(1, stats.Unsupported)
        Assert.Equal(1, stats.Failed)
        ' A failed entry reads as the file path, then " - ", then the reason.
        Assert.StartsWith(garbage & " - ", stats.FailedFiles.Single())
        Assert.False(stats.Cancelled)

        ' Faces must come out in the order EnumerateFontFiles yields their files, with ids
        ' numbered from 1 in that same order.
        Dim fontsInOrder = FontLibrary.EnumerateFontFiles(dir, True, CancellationToken.None).
            Where(Function(f) {"sans.ttf", "mono.ttf"}.Contains(Path.GetFileName(f))).ToList()
        Assert.Equal(fontsInOrder, library.AllFaces().Select(Function(f) f.Path))
        Assert.Equal({1, 2}, library.AllFaces().Select(Function(f) f.Id))
        Assert.Equal(fontsInOrder(1), library.GetFace(2).Path)
        ' Ids run only to 2 here, so 3 finds nothing and gives Nothing.
        Assert.Null(library.GetFace(3))
    End Sub

    <Fact>
    Public Sub Scan_StopsWhenCancelled()
        Dim dir = NewFolder()
        For i = 1 To 40
            WriteFile(Path.Combine(dir, i & ".ttf"), Text.Encoding.ASCII.GetBytes("not a font " & i))
        Next
        Dim cts As New CancellationTokenSource()
        ' The progress callback cancels on its very first call.
        Dim stats = New FontLibrary().Scan(False, {dir}, False, Sub(done, total, current) cts.Cancel(), cts.Token)
        Assert.True(stats.Cancelled)
        ' The range accepts some files being read before the scan stops, but it requires the scan
        ' to stop before all 40 have failed.
        Assert.InRange(stats.Failed, 8, 39)
    End Sub

    <Fact>
    Public Sub HashCandidates_HashesOnlyFilesWhoseSizeRecurs()
        Dim dir = NewFolder()
        File.Copy(Sans, Path.Combine(dir, "a.ttf"))
        ' The two copies share a size, so both are hash candidates; mono.ttf has a size of its own
        ' and is skipped, which leaves 2 entries keyed by path.
        File.Copy(Sans, Path.Combine(dir, "copy.ttf"))
        File.Copy(Mono, Path.Combine(dir, "mono.ttf"))
        Dim library As New FontLibrary()
        library.Scan(False, {dir}, False, Nothing, CancellationToken.None)

        Dim hashes = library.HashCandidates(CancellationToken.None, Nothing)

        Assert.Equal(2, hashes.Count)
        Assert.Equal(hashes(Path.Combine(dir, "a.ttf")), hashes(Path.Combine(dir, "copy.ttf")))
        Assert.False(hashes.ContainsKey(Path.Combine(dir, "mono.ttf")))
    End Sub

End Class
