''' <summary>Fonts from Debian's fonts-dejavu-core, and files that the tests make from them.</summary>
Module TestFiles
    ''' <summary>
    ''' These are absolute paths where fonts-dejavu-core installs the fonts, so the tests need that
    ''' package present.
    ''' </summary>
    Public Const Sans As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"
    Public Const SansBold As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf"
    Public Const Mono As String = "/usr/share/fonts/truetype/dejavu/DejaVuSansMono.ttf"

    Public Function NewFolder() As String
        ' A GUID name keeps each folder unique; nothing here deletes them afterwards.
        Dim dir = Path.Combine(Path.GetTempPath(), "fpp-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Writes each value as bytesEach bytes, most significant first, and keeps only the low bytes:
    ''' BigEndian(2, &amp;H1F64F) gives F6 4F.
    ''' </summary>
    Public Function BigEndian(bytesEach As Integer, ParamArray values As Long()) As Byte()
        Dim result As New List(Of Byte)
        For Each v In values
            For k = bytesEach - 1 To 0 Step -1
                result.Add(CByte((v >> (8 * k)) And &HFF))
            Next
        Next
        Return result.ToArray()
    End Function

    ''' <summary>A .ttc collection holding the given fonts whole, their table offsets moved.</summary>
    Public Function MakeCollection(target As String, ParamArray fonts As String()) As String
        ' The header holds a tag, a version and the font count, four bytes each, and is followed
        ' by one four-byte offset per font.
        Dim file As New List(Of Byte)(BigEndian(4, &H74746366L, &H10000L, fonts.Length))
        Dim bodies = fonts.Select(Function(f) IO.File.ReadAllBytes(f)).ToList()
        ' Bodies start after the 12-byte header and the offsets: for two fonts the first starts at
        ' 20 and the second at 20 plus the first's length.
        Dim offset = 12L + 4 * fonts.Length
        For Each body In bodies
            file.AddRange(BigEndian(4, offset))
            offset += body.Length
        Next
        For Each body In bodies
            ' base equals the offset written for this body above, because the bodies are appended
            ' in the same order.
            Dim base = file.Count
            Dim numTables = FontPreviewerPP.BigEndianReader.ReadUInt16(body, 4)
            For t = 0 To numTables - 1
                ' The table offset sits 8 bytes into each 16-byte record; it counts from the
                ' font's own start, and adding base makes it count from the start of the
                ' collection file.
                Dim rec = 12 + t * 16 + 8
                Dim moved = BigEndian(4, FontPreviewerPP.BigEndianReader.ReadUInt32(body, rec) + CLng(base))
                Array.Copy(moved, 0, body, rec, 4)
            Next
            file.AddRange(body)
        Next
        IO.File.WriteAllBytes(target, file.ToArray())
        Return target
    End Function

    Public Function WriteFile(path As String, content As Byte()) As String
        IO.File.WriteAllBytes(path, content)
        Return path
    End Function
End Module
