' Reads sfnt font files into FaceInfo records, checks their structure, and copies single faces out
' of collections. ReadFaces finds one face offset or several from the first 12 bytes and passes
' each to ReadOneFace. ReadOneFace maps table tags to TableRec entries through ReadDirectory and
' fetches size-capped table bytes through ReadTable; the name, cmap and GSUB/GPOS parsers then
' decode those bytes. Validate walks the same directory and helpers for one chosen face and
' appends ValidationCheck entries in a fixed order, stopping early when a header fails.
' ExtractFace rebuilds one collection face as a standalone file in memory. The class has no
' fields, and each public entry point opens its own read-only stream, so calls share no state.
Imports System.IO

''' <summary>
''' Reads TrueType/OpenType font files, both single-face files and .ttc
''' collections. It extracts the face metadata, Unicode coverage, GSUB/GPOS
''' layout scripts and Bengali layout features, and performs structural
''' validation.
''' </summary>
Public NotInheritable Class SfntFont
    ''' <summary>
    ''' All members are Shared, so the class is not meant to be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads every face of a font file. A plain TrueType/OpenType file holds
    ''' one face, a .ttc collection holds several.
    ''' </summary>
    Public Shared Function ReadFaces(path As String) As List(Of FaceInfo)
        ' Holds one FaceInfo per face found; a failure at file level replaces the whole list with
        ' a single error entry.
        Dim faces As New List(Of FaceInfo)()
        ' Set before the stream opens so the error entry in the outer Catch can still report the
        ' size; it stays 0 if FileInfo itself fails.
        Dim fileSize As Long = 0L

        Try
            fileSize = New FileInfo(path).Length
            ' Sharing ReadWrite and Delete lets the file be read while another process holds it
            ' open for writing or renames or deletes it.
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                ' Twelve bytes cover the sfnt version or tag and, for a collection, the 32-bit
                ' face count at offset 8.
                Dim head As Byte() = New Byte(11) {}
                ' Anything shorter cannot hold either header, so it is rejected before any tag is
                ' compared.
                If fs.Read(head, 0, 12) < 12 Then Throw New InvalidDataException("File too small to be a font")
                Dim tag = BigEndianReader.Tag4(head, 0)
                Dim foffsets As New List(Of Long)()
                Dim isColl = False
                If tag = "ttcf" Then
                    isColl = True
                    ' The count is read as signed; the 1 to 256 range check also bounds the offset
                    ' array below, because 256 faces need only 1024 bytes.
                    Dim numFonts = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(head, 8))
                    If numFonts < 1 OrElse numFonts > 256 Then Throw New InvalidDataException("Invalid collection face count")
                    ' The per-face offsets follow the 12-byte collection header directly, so the
                    ' stream is already positioned at them.
                    Dim dir As Byte() = New Byte(numFonts * 4 - 1) {}
                    If fs.Read(dir, 0, dir.Length) < dir.Length Then Throw New InvalidDataException("Truncated collection header")
                    For i = 0 To numFonts - 1
                        ' Each entry is a 32-bit absolute file offset to that face's offset table;
                        ' for example, face 2 is read from bytes 8 to 11 of dir.
                        foffsets.Add(CLng(BigEndianReader.ReadUInt32(dir, i * 4)))
                    Next
                Else
                    ' Web fonts are rejected with their own message before the general signature
                    ' test would report them as not being a font.
                    If tag = "wOFF" OrElse tag = "wOF2" Then
                        Throw New NotSupportedException("WOFF/WOFF2 web fonts are not read")
                    End If
                    ' The accepted signatures are the 0x00010000 version word and the tags OTTO,
                    ' true and typ1; a single face starts at file offset 0.
                    If BigEndianReader.ReadUInt32(head, 0) = &H10000UI OrElse tag = "OTTO" OrElse tag = "true" OrElse tag = "typ1" Then
                        foffsets.Add(0L)
                    Else
                        Throw New InvalidDataException("Not a TrueType/OpenType font")
                    End If
                End If
                For i = 0 To foffsets.Count - 1
                    ' A CollectionIndex of -1 marks a face that does not come from a collection.
                    Dim f As New FaceInfo() With {
                        .Path = path,
                        .FileName = System.IO.Path.GetFileName(path),
                        .FileSize = fileSize,
                        .CollectionIndex = If(isColl, i, -1)
                    }
                    ' A failure in one face is recorded in that face's ErrorText, and the face is
                    ' still added with whatever fields were filled before the exception, so the
                    ' other faces of a collection are still read.
                    Try
                        ReadOneFace(fs, foffsets(i), f)
                    Catch ex As Exception
                        f.ErrorText = ex.Message
                    End Try

                    faces.Add(f)
                Next
            End Using
        Catch ex As Exception
            ' Any faces already added are discarded, and one entry carrying the file-level error
            ' message takes their place.
            Dim f As New FaceInfo() With {
                .Path = path,
                .FileName = System.IO.Path.GetFileName(path),
                .FileSize = fileSize,
                .ErrorText = ex.Message
            }
            faces.Clear()
            faces.Add(f)
        End Try

        Return faces
    End Function

    ''' <summary>
    ''' Parses the sfnt table directory of the face starting at offset.
    ''' </summary>
    Friend Shared Function ReadDirectory(fs As FileStream, offset As Long) As Dictionary(Of String, TableRec)
        ' The offset is where the face's own offset table starts: 0 for a single font, or a
        ' collection entry.
        fs.Position = offset
        Dim h As Byte() = New Byte(11) {}
        If fs.Read(h, 0, 12) < 12 Then Throw New InvalidDataException("Truncated offset table")
        ' numTables is at offset 4 of the 12-byte offset table; the 1 to 512 limit caps the
        ' directory read at 8192 bytes.
        Dim numTables = BigEndianReader.ReadUInt16(h, 4)
        If numTables < 1 OrElse numTables > 512 Then
            Throw New InvalidDataException("Invalid table count " & numTables)
        End If
        Dim dir As Byte() = New Byte(numTables * 16 - 1) {}
        If fs.Read(dir, 0, dir.Length) < dir.Length Then Throw New InvalidDataException("Truncated table directory")
        Dim tables As New Dictionary(Of String, TableRec)()
        ' Each directory record is 16 bytes: tag, checksum, offset and length, in that order.
        For i = 0 To numTables - 1
            Dim t As New TableRec()
            t.Tag = BigEndianReader.Tag4(dir, i * 16)
            t.Checksum = BigEndianReader.ReadUInt32(dir, i * 16 + 4)
            t.Offset = BigEndianReader.ReadUInt32(dir, i * 16 + 8)
            t.Length = BigEndianReader.ReadUInt32(dir, i * 16 + 12)
            ' The first record wins when a tag is repeated.
            If Not tables.ContainsKey(t.Tag) Then
                tables(t.Tag) = t
            End If
        Next
        Return tables
    End Function

    ''' <summary>
    ''' Reads up to maxLen bytes of the named table, or Nothing if absent or
    ''' beyond the end of the file.
    ''' </summary>
    Friend Shared Function ReadTable(fs As FileStream, d As Dictionary(Of String, TableRec), tag As String, Optional maxLen As Long = 16777216L) As Byte()
        ' Absent tags and tables that start at or past the end of the file return Nothing, and
        ' callers test for that before indexing.
        Dim rt As TableRec = Nothing
        If Not d.TryGetValue(tag, rt) Then Return Nothing
        If rt.Offset < 0 OrElse rt.Offset >= fs.Length Then Return Nothing
        ' The length is clamped three ways. For example, a 100000-byte head read with maxLen 64
        ' yields only its first 64 bytes, and a 50-byte table starting 10 bytes before the end of
        ' the file yields 10 bytes.
        Dim len As Long = Math.Min(Math.Min(rt.Length, maxLen), fs.Length - rt.Offset)
        ' A zero-length table gives an empty array rather than Nothing, which keeps
        ' present-but-empty distinct from absent.
        If len <= 0 Then Return New Byte(-1) {}
        Dim b As Byte() = New Byte(CInt(len) - 1) {}
        fs.Position = rt.Offset
        Dim total = 0
        ' FileStream.Read may return fewer bytes than requested, so reading repeats until the
        ' buffer is full or the stream ends.
        While total < b.Length
            Dim n = fs.Read(b, total, b.Length - total)
            If n <= 0 Then Exit While
            total += n
        End While
        ' On a short read the array is trimmed to the bytes actually read, so callers can rely on
        ' Length when they check bounds.
        If total < b.Length Then
            ReDim Preserve b(total - 1)
        End If
        Return b
    End Function

    ''' <summary>
    ''' Parses one face: reads the sfnt directory at the given offset and reads
    ''' metadata from the head, maxp, OS/2, post, name, fvar and GSUB/GPOS tables.
    ''' </summary>
    Private Shared Sub ReadOneFace(fs As FileStream, offset As Long, f As FaceInfo)
        Dim d = ReadDirectory(fs, offset)

        ' --- outline type from the presence of the glyph tables ---
        If d.ContainsKey("CFF ") OrElse d.ContainsKey("CFF2") Then
            ' CFF tables are tested before glyf, so a face carrying both is reported as CFF.
            f.Outline = "CFF (PostScript outlines)"
        ElseIf d.ContainsKey("glyf") Then
            f.Outline = "TrueType (glyf)"
        Else
            f.Outline = "Bitmap / unknown"
        End If

        ' --- head: units per em, style bits ---
        Dim head = ReadTable(fs, d, "head", 64)
        ' 46 bytes reach macStyle at offset 44; unitsPerEm is at 18 and fontRevision, a 16.16
        ' fixed value, is at 4.
        If head IsNot Nothing AndAlso head.Length >= 46 Then
            f.UnitsPerEm = BigEndianReader.ReadUInt16(head, 18)
            Dim style = BigEndianReader.ReadUInt16(head, 44)
            f.Bold = (style And 1) <> 0
            f.Italic = (style And 2) <> 0
            ' The invariant culture keeps a period as the decimal mark, so a revision of 1.5
            ' becomes "1.5"; ReadNames later replaces it when name ID 5 exists.
            f.Version = BigEndianReader.Fixed(head, 4).ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' --- maxp: glyph count ---
        Dim maxp = ReadTable(fs, d, "maxp", 8)
        ' numGlyphs is the 16-bit value at offset 4 of maxp.
        If maxp IsNot Nothing AndAlso maxp.Length >= 6 Then
            f.NumGlyphs = BigEndianReader.ReadUInt16(maxp, 4)
        End If

        ' --- OS/2: weight, width, typographic metrics, fsType, PANOSE ---
        Dim os2 = ReadTable(fs, d, "OS/2", 128)
        ' 64 bytes reach fsSelection at offset 62; a shorter OS/2 is ignored entirely.
        If os2 IsNot Nothing AndAlso os2.Length >= 64 Then
            Dim ver = BigEndianReader.ReadUInt16(os2, 0)
            f.Weight = BigEndianReader.ReadUInt16(os2, 4)
            ' Weights outside 1 to 1000 are replaced by 400.
            If f.Weight < 1 OrElse f.Weight > 1000 Then f.Weight = 400
            f.Width = BigEndianReader.ReadUInt16(os2, 6)
            f.FsType = BigEndianReader.ReadUInt16(os2, 8)
            ' The ten PANOSE bytes lie at offsets 32 to 41.
            For p = 0 To 9
                f.Panose(p) = os2(32 + p)
            Next
            Dim sel = BigEndianReader.ReadUInt16(os2, 62)
            ' fsSelection bit 0 means italic and bit 5 means bold; these can only add to the head
            ' flags, never clear them.
            If (sel And &H1) <> 0 Then f.Italic = True
            If (sel And &H20) <> 0 Then f.Bold = True
            ' sxHeight and sCapHeight exist from OS/2 version 2 on, at offsets 86 and 88, so 90
            ' bytes are needed.
            If ver >= 2 AndAlso os2.Length >= 90 Then
                f.XHeight = BigEndianReader.ReadInt16(os2, 86)
                f.CapHeight = BigEndianReader.ReadInt16(os2, 88)
            End If
        End If

        ' --- post: monospacing and italic angle ---
        Dim post = ReadTable(fs, d, "post", 32)
        If post IsNot Nothing AndAlso post.Length >= 16 Then
            ' isFixedPitch is the 32-bit value at offset 12 and italicAngle is the fixed value at
            ' offset 4; any angle beyond 0.01 degrees in either direction marks the face italic.
            f.Monospace = BigEndianReader.ReadUInt32(post, 12) <> 0
            If Math.Abs(BigEndianReader.Fixed(post, 4)) > 0.01 Then f.Italic = True
        End If
        ' PANOSE proportion 9 is monospaced.
        If f.Panose(0) = 2 AndAlso f.Panose(3) = 9 Then f.Monospace = True

        ' --- name table: family, style, copyright, version, licensing ---
        ReadNames(fs, d, f)

        ' --- fvar: variation axes ---
        If d.ContainsKey("fvar") Then
            ' The 4096-byte cap limits how many axis records are available; records beyond it are
            ' dropped by the bounds test in the loop.
            Dim fvar = ReadTable(fs, d, "fvar", 4096)
            If fvar IsNot Nothing AndAlso fvar.Length >= 16 Then
                f.Variable = True
                ' The fvar header holds the axes array offset at 4, the axis count at 8 and the
                ' axis record size at 10.
                Dim offAxes = BigEndianReader.ReadUInt16(fvar, 4)
                Dim countAxes = BigEndianReader.ReadUInt16(fvar, 8)
                Dim sizeAxes = BigEndianReader.ReadUInt16(fvar, 10)
                ' An axis record needs at least 20 bytes (tag, minimum, default, maximum, flags
                ' and name ID). Stepping by the declared size skips any extra bytes; at most 16
                ' axes are read.
                If sizeAxes >= 20 Then
                    For i = 0 To Math.Min(countAxes, 16) - 1
                        ' Example: with the axes at offset 16 and 20-byte records, axis 2 starts
                        ' at 16 + 2 * 20 = 56.
                        Dim ao = offAxes + i * sizeAxes
                        If ao + 20 > fvar.Length Then Exit For
                        f.Axes.Add(New AxisInfo() With {
                            .Tag = BigEndianReader.Tag4(fvar, ao),
                            .Min = BigEndianReader.Fixed(fvar, ao + 4),
                            .DefaultValue = BigEndianReader.Fixed(fvar, ao + 8),
                            .Max = BigEndianReader.Fixed(fvar, ao + 12)
                        })
                    Next
                End If
            End If
        End If

        ' --- cmap: character coverage ---
        Dim cm = ReadTable(fs, d, "cmap", 8 * 1024 * 1024)
        ' Without a cmap, Ranges, MaxMappedGid and CharCount keep their FaceInfo defaults.
        If cm IsNot Nothing Then
            Dim maxGid = 0
            Dim ranges = ParseCmap(cm, maxGid)
            f.Ranges = ranges
            f.MaxMappedGid = maxGid
            Dim total As Long = 0
            ' Ranges holds inclusive start and end pairs, so the pair 0x20 to 0x7E counts 95 code
            ' points.
            For i = 0 To ranges.Length - 2 Step 2
                total += ranges(i + 1) - ranges(i) + 1
            Next
            ' The Long total is clamped before being narrowed into the Integer field.
            f.CharCount = CType(Math.Min(total, Int32.MaxValue), Integer)
        End If

        ' --- GSUB/GPOS: script and feature presence ---
        If d.ContainsKey("GSUB") Then
            ' LayoutScripts is shared by the GSUB and GPOS passes, so scripts from both tables are
            ' merged into one list, while Bengali features are kept per table.
            Dim gsub = ReadLayoutHead(fs, d, "GSUB")
            If gsub IsNot Nothing Then LayoutFeatures(gsub, f.LayoutScripts, f.BengaliGsub)
        End If
        If d.ContainsKey("GPOS") Then
            Dim gpos = ReadLayoutHead(fs, d, "GPOS")
            If gpos IsNot Nothing Then LayoutFeatures(gpos, f.LayoutScripts, f.BengaliGpos)
        End If
        ' Ordinal sorting gives a culture-independent order for display.
        f.LayoutScripts.Sort(StringComparer.Ordinal)
        f.BengaliGsub.Sort(StringComparer.Ordinal)
        f.BengaliGpos.Sort(StringComparer.Ordinal)

        ' --- fallbacks so the UI always has something to show ---
        If String.IsNullOrEmpty(f.Family) Then f.Family = System.IO.Path.GetFileNameWithoutExtension(f.Path)
        ' The style is built from the bold and italic flags gathered from head, OS/2 and post;
        ' when neither is set it stays empty and becomes "Regular" on the next line.
        If String.IsNullOrEmpty(f.Style) Then
            f.Style = If(f.Bold, "Bold", "") & If(f.Italic, " Italic", "")
        End If
        If String.IsNullOrEmpty(f.Style) Then f.Style = "Regular"
        If String.IsNullOrEmpty(f.FullName) Then f.FullName = (f.Family & " " & f.Style).Trim()
    End Sub

    ''' <summary>
    ''' Reads all name records of the given name-table bytes, returning one
    ''' best decoded string per name ID.
    ''' </summary>
    Friend Shared Function ReadNameRecords(nm As Byte()) As Dictionary(Of Integer, String)
        ' Each name ID keeps its best-ranked text so far together with that rank.
        Dim candidates As New Dictionary(Of Integer, Tuple(Of Integer, String))()
        ' Fewer than 6 bytes cannot hold the format, count and string-offset header.
        If nm Is Nothing OrElse nm.Length < 6 Then Return New Dictionary(Of Integer, String)()

        Dim count = BigEndianReader.ReadUInt16(nm, 2)
        Dim storage = BigEndianReader.ReadUInt16(nm, 4)
        For i = 0 To count - 1
            ' Name records start at offset 6 and are 12 bytes each; the loop stops at the first
            ' record that would run past the buffer.
            Dim r = 6 + i * 12
            If r + 12 > nm.Length Then Exit For
            Dim platform = BigEndianReader.ReadUInt16(nm, r)
            Dim encoding = BigEndianReader.ReadUInt16(nm, r + 2)
            Dim language = BigEndianReader.ReadUInt16(nm, r + 4)
            Dim nameId = BigEndianReader.ReadUInt16(nm, r + 6)
            Dim length = BigEndianReader.ReadUInt16(nm, r + 8)
            ' The string offset is relative to the storage area and is summed as Long; strings
            ' that are empty or that run past the buffer are skipped.
            Dim offset = CLng(storage) + BigEndianReader.ReadUInt16(nm, r + 10)
            If length = 0 OrElse offset < 0 OrElse offset + length > nm.Length Then Continue For

            Dim text As String
            Dim rank As Integer
            ' Windows and Unicode platform strings are UTF-16 big-endian, and an odd byte length
            ' is rounded down so a stray half character is dropped.
            If platform = 3 OrElse platform = 0 Then
                text = System.Text.Encoding.BigEndianUnicode.GetString(nm, CInt(offset), length And Not 1)
                ' Ranks are 100 for Windows language 0x409, 80 for other Windows languages, 60 for
                ' the Unicode platform, and 40 or 20 for Macintosh. For example, a Windows 0x409
                ' family name beats a Macintosh one whichever record comes first.
                rank = If(platform = 3 AndAlso language = &H409, 100,
                      If(platform = 3, 80, 60))
            ElseIf platform = 1 AndAlso encoding = 0 Then
                ' Code page 28591 is ISO-8859-1, which maps each byte to one character.
                text = System.Text.Encoding.GetEncoding(28591).GetString(nm, CInt(offset), length)
                rank = If(language = 0, 40, 20)
            Else
                Continue For
            End If
            ' Embedded nulls are removed before trimming; a record left empty is skipped, so a
            ' lower-ranked non-empty record for the same ID can still be used.
            text = text.Replace(vbNullChar, "").Trim()
            If text.Length = 0 Then Continue For

            Dim cur As Tuple(Of Integer, String) = Nothing
            ' The test is strictly less than, so when two records have equal rank the first one
            ' read is kept.
            If Not candidates.TryGetValue(nameId, cur) OrElse cur.Item1 < rank Then
                candidates(nameId) = Tuple.Create(rank, text)
            End If
        Next

        ' The ranks are dropped, leaving one string per name ID.
        Dim result As New Dictionary(Of Integer, String)()
        For Each kv In candidates
            result(kv.Key) = kv.Value.Item2
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads the name table: one best decoded string per relevant name ID.
    ''' Family prefers name 16 over 1, subfamily prefers 17 over 2 so
    ''' that typographic family names win over legacy ones.
    ''' </summary>
    Private Shared Sub ReadNames(fs As FileStream, dir As Dictionary(Of String, TableRec), f As FaceInfo)
        ' A missing name table gives Nothing, which ReadNameRecords turns into an empty
        ' dictionary, so every lookup below fails.
        Dim byName = ReadNameRecords(ReadTable(fs, dir, "name", 1 * 1024 * 1024))

        Dim s As String = Nothing
        ' Family and Style are set to "" when neither ID exists; ReadOneFace replaces those empty
        ' values with fallbacks afterwards.
        f.Family = If(byName.TryGetValue(16, s), s, If(byName.TryGetValue(1, s), s, ""))
        f.Style = If(byName.TryGetValue(17, s), s, If(byName.TryGetValue(2, s), s, ""))
        If byName.TryGetValue(4, s) Then f.FullName = s
        If byName.TryGetValue(6, s) Then f.PsName = s
        ' Every "Version " occurrence is removed, so "Version 2.001; build" becomes "2.001;
        ' build", replacing the head revision.
        If byName.TryGetValue(5, s) Then f.Version = s.Replace("Version ", "").Trim()
        If byName.TryGetValue(0, s) Then f.Copyright = s
        If byName.TryGetValue(9, s) Then f.Designer = s
        If byName.TryGetValue(8, s) Then f.Manufacturer = s
        If byName.TryGetValue(13, s) Then f.License = s
        If byName.TryGetValue(14, s) Then f.LicenseUrl = s
    End Sub

    ''' <summary>
    ''' Parses the cmap table and returns sorted inclusive codepoint ranges
    ''' [startCode, endCode, ...]. Prefers the full Unicode subtable; handles
    ''' formats 12 and 4. maxGid receives the highest glyph index mapped.
    ''' </summary>
    Public Shared Function ParseCmap(cm As Byte(), ByRef maxGid As Integer) As Integer()
        ' maxGid is reset first so that an early empty return still reports 0.
        maxGid = 0
        If cm.Length < 4 Then Return New Integer(-1) {}
        ' The cmap header is version and numTables; 8-byte encoding records (platform, encoding,
        ' offset) follow from offset 4.
        Dim numSub = BigEndianReader.ReadUInt16(cm, 2)
        Dim chosen As Long = -1
        Dim quality = -1
        For i = 0 To numSub - 1
            Dim r = 4 + i * 8
            If r + 8 > cm.Length Then Exit For
            Dim pid = BigEndianReader.ReadUInt16(cm, r)
            Dim sid = BigEndianReader.ReadUInt16(cm, r + 2)
            Dim so As Long = BigEndianReader.ReadUInt32(cm, r + 4)
            ' A subtable offset must leave room for its format word, which is read here to rank
            ' the subtable.
            If so + 4 > CLng(cm.Length) Then Continue For
            Dim fmt = BigEndianReader.ReadUInt16(cm, CInt(so))
            Dim q = -1
            ' Quality ranks full-repertoire format 12 highest: Windows (3,10) scores 100, Unicode
            ' (0,4 or 6) scores 90, other Unicode format 12 scores 85, Windows (3,1) format 4
            ' scores 70 and Unicode format 4 scores 60. Other subtables score -1 and are never
            ' chosen. Ties keep the earlier subtable.
            If pid = 3 AndAlso sid = 10 AndAlso fmt = 12 Then
                q = 100
            ElseIf pid = 0 AndAlso (sid = 4 OrElse sid = 6) AndAlso fmt = 12 Then
                q = 90
            ElseIf pid = 3 AndAlso sid = 1 AndAlso fmt = 4 Then
                q = 70
            ElseIf pid = 0 AndAlso fmt = 4 Then
                q = 60
            ElseIf pid = 0 AndAlso fmt = 12 Then
                q = 85
            End If
            If q > quality Then
                quality = q
                chosen = so
            End If
        Next
        ' With no usable subtable the result is an empty range list and maxGid stays 0.
        If chosen < 0 Then Return New Integer(-1) {}

        Dim raw As New List(Of Integer)()
        Dim start = CInt(chosen)
        Dim f = BigEndianReader.ReadUInt16(cm, start)
        If f = 12 Then
            ' A format 12 header is 16 bytes with numGroups at offset 12; each following group is
            ' 12 bytes holding start code, end code and start glyph.
            Dim ngroups = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(cm, start + 12))
            For g = 0 To ngroups - 1
                Dim go = start + 16 + g * 12
                If go + 12 > cm.Length Then Exit For
                Dim sc = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(cm, go))
                Dim ec = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(cm, go + 4))
                Dim sg = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(cm, go + 8))
                ' Groups whose end precedes their start, or that reach past U+10FFFF, are skipped.
                If ec < sc OrElse ec > &H10FFFF Then Continue For
                raw.Add(sc)
                raw.Add(ec)
                ' The group's last glyph is startGlyph + (end - start), computed as Long; for
                ' example, 0x41 to 0x5A starting at glyph 36 reaches glyph 61.
                Dim hi = CLng(sg) + (ec - sc)
                If hi > maxGid Then maxGid = CType(Math.Min(hi, Int32.MaxValue), Integer)
            Next
        ElseIf f = 4 Then
            ' Format 4 stores endCode from offset 14, then a 2-byte pad, then startCode, idDelta
            ' and idRangeOffset, each segCountX2 bytes long. For example, with segX2 = 8 the
            ' arrays start at +14, +24, +32 and +40.
            Dim segX2 = BigEndianReader.ReadUInt16(cm, start + 6)
            Dim segs = segX2 \ 2
            Dim oEnd = start + 14
            Dim oStart = oEnd + segX2 + 2
            Dim oDelta = oStart + segX2
            Dim oRange = oDelta + segX2
            For s = 0 To segs - 1
                ' The idRangeOffset entry is the last array read for a segment, so once it would
                ' fall outside the buffer no further segment can be read.
                If oRange + s * 2 + 2 > cm.Length Then Exit For
                Dim ecv = BigEndianReader.ReadUInt16(cm, oEnd + s * 2)
                Dim scv = BigEndianReader.ReadUInt16(cm, oStart + s * 2)
                Dim delta = BigEndianReader.ReadUInt16(cm, oDelta + s * 2)
                Dim rng = BigEndianReader.ReadUInt16(cm, oRange + s * 2)
                ' Inverted segments and the 0xFFFF terminator segment are skipped, and an end of
                ' 0xFFFF is clamped to 0xFFFE.
                If scv > ecv OrElse scv = &HFFFF Then Continue For
                If ecv = &HFFFF Then ecv = &HFFFE
                ' With idRangeOffset 0 the glyph is (code + delta) mod 65536 and the whole segment
                ' counts as mapped. Reading delta unsigned and masking gives the same result as
                ' signed addition; for example, 0x41 + 0xFFE3 masked gives 0x24, which is glyph
                ' 36.
                If rng = 0 Then
                    raw.Add(scv)
                    raw.Add(ecv)
                    Dim hi = (ecv + delta) And &HFFFF
                    Dim lo = (scv + delta) And &HFFFF
                    If hi > maxGid Then maxGid = hi
                    If lo > maxGid Then maxGid = lo
                Else
                    ' Otherwise the glyph comes from glyphIdArray, addressed from this segment's
                    ' idRangeOffset entry plus rng plus 2 per code point. Glyph 0 means unmapped
                    ' and ends the current run, so only mapped code points enter the ranges.
                    Dim runStart = -1
                    For cp = scv To ecv
                        Dim idx = oRange + s * 2 + rng + (cp - scv) * 2
                        Dim gid = If(idx + 2 <= cm.Length, BigEndianReader.ReadUInt16(cm, idx), 0)
                        If gid <> 0 Then gid = (gid + delta) And &HFFFF
                        If gid > maxGid Then maxGid = gid
                        If gid <> 0 Then
                            If runStart < 0 Then runStart = cp
                        ElseIf runStart >= 0 Then
                            raw.Add(runStart)
                            raw.Add(cp - 1)
                            runStart = -1
                        End If
                    Next
                    ' A run still open at the end of the segment closes at the segment's end code.
                    If runStart >= 0 Then
                        raw.Add(runStart)
                        raw.Add(ecv)
                    End If
                End If
            Next
        End If
        ' Groups and segments can overlap or touch, so they are merged into a single sorted,
        ' non-overlapping list.
        Return MergeRanges(raw)
    End Function

    ''' <summary>
    ''' Sorts and merges the given range list into a minimal set of inclusive
    ''' sorted codepoint ranges [lo0, hi0, lo1, hi1, ...].
    ''' </summary>
    Private Shared Function MergeRanges(raw As List(Of Integer)) As Integer()
        ' Pairs are taken two values at a time; a trailing odd value would be ignored.
        Dim pairs As New List(Of Tuple(Of Integer, Integer))()
        For i = 0 To raw.Count - 2 Step 2
            pairs.Add(Tuple.Create(raw(i), raw(i + 1)))
        Next
        ' Sorting by start alone is enough, because the merge keeps the larger end whenever starts
        ' coincide.
        pairs.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
        Dim merged As New List(Of Integer)()
        ' A curStart of -1 means no range is open yet.
        Dim curStart = -1
        Dim curEnd = -2
        For Each p In pairs
            If curStart < 0 Then
                curStart = p.Item1 : curEnd = p.Item2
            ElseIf p.Item1 <= curEnd + 1 Then
                If p.Item2 > curEnd Then curEnd = p.Item2
            Else
                merged.Add(curStart) : merged.Add(curEnd)
                curStart = p.Item1 : curEnd = p.Item2
            End If
        Next
        ' The last open range is flushed after the loop.
        If curStart >= 0 Then
            merged.Add(curStart) : merged.Add(curEnd)
        End If
        Return merged.ToArray()
    End Function

    ''' <summary>
    ''' Reads the header of a GSUB or GPOS table (10 bytes hold the version
    ''' word and the three list offsets), then the table up to its lookup list
    ''' when that list follows the script and feature lists, otherwise the whole
    ''' table, at most 4 MB. Returns Nothing if unavailable.
    ''' </summary>
    Private Shared Function ReadLayoutHead(fs As FileStream, dir As Dictionary(Of String, TableRec), tag As String) As Byte()
        ' Indexing the dictionary directly requires the tag to be present; both callers check
        ' ContainsKey first.
        Dim rt As TableRec = dir(tag)
        If rt.Offset >= fs.Length Then Return Nothing
        Dim len As Long = Math.Min(rt.Length, fs.Length - rt.Offset)
        ' Ten bytes are needed: the 4-byte version, then the script, feature and lookup list
        ' offsets at 4, 6 and 8.
        If len < 10 Then Return Nothing
        Dim head As Byte() = New Byte(9) {}
        fs.Position = rt.Offset
        ' This first read fetches only the three list offsets, which decide how much of the table
        ' to load.
        fs.Read(head, 0, 10)
        Dim scriptOff = BigEndianReader.ReadUInt16(head, 4)
        Dim featOff = BigEndianReader.ReadUInt16(head, 6)
        Dim lookupOff = BigEndianReader.ReadUInt16(head, 8)
        Dim need As Long = len
        ' LayoutFeatures uses only the script and feature lists, so when the lookup list comes
        ' after both, the bytes before it are enough. For example, offsets 10, 200 and 5000 load
        ' 5000 bytes; any other arrangement loads the whole table.
        If lookupOff > scriptOff AndAlso lookupOff > featOff Then
            need = lookupOff
        End If
        need = Math.Min(need, 4 * 1024 * 1024)
        ' Unlike ReadTable, this array is not trimmed on a short read, so any unread tail stays
        ' zero.
        Dim b As Byte() = New Byte(CInt(need) - 1) {}
        fs.Position = rt.Offset
        Dim total = 0
        While total < b.Length
            Dim n = fs.Read(b, total, b.Length - total)
            If n <= 0 Then Exit While
            total += n
        End While
        Return b
    End Function

    ''' <summary>
    ''' Parses the script list and feature list of a GSUB or GPOS table, adding any
    ''' four-letter script tags not yet present to allScripts, and the feature tags
    ''' of every script whose tag is "beng" or "bng2" to bengali.
    ''' Note that several fonts carry their Bangla script under the code bng2.
    ''' </summary>
    Private Shared Sub LayoutFeatures(b As Byte(), allScripts As List(Of String), bengali As List(Of String))
        ' Both offsets are relative to the start of the table, and 0 means the list is absent.
        Dim scriptOff = BigEndianReader.ReadUInt16(b, 4)
        Dim featOff = BigEndianReader.ReadUInt16(b, 6)
        If scriptOff = 0 OrElse featOff = 0 OrElse scriptOff >= b.Length OrElse featOff >= b.Length Then Return
        ' The FeatureList is a count followed by 6-byte records (tag and offset); featTags is
        ' indexed by feature index, which is the number that LangSys tables store.
        Dim nFeat = BigEndianReader.ReadUInt16(b, featOff)
        Dim featTags As String() = New String(nFeat - 1) {}
        For i = 0 To nFeat - 1
            featTags(i) = BigEndianReader.Tag4(b, featOff + 2 + i * 6)
        Next
        Dim nScripts = BigEndianReader.ReadUInt16(b, scriptOff)
        ' ScriptList records are 6 bytes: a tag and a Script table offset relative to the
        ' ScriptList.
        For i = 0 To nScripts - 1
            Dim recOff = scriptOff + 2 + i * 6
            Dim tag = BigEndianReader.Tag4(b, recOff)
            ' The Contains check keeps allScripts free of duplicates across the GSUB and GPOS
            ' calls.
            If Not allScripts.Contains(tag) Then allScripts.Add(tag)
            If tag = "beng" OrElse tag = "bng2" Then
                ' A Script table holds defaultLangSys at 0, langSysCount at 2 and 6-byte
                ' LangSysRecords from 4; the +4 within a record skips its tag to reach the offset,
                ' which is relative to the Script table.
                Dim so = scriptOff + BigEndianReader.ReadUInt16(b, recOff + 4)
                Dim langs As New List(Of Integer)()
                Dim dflt = BigEndianReader.ReadUInt16(b, so)
                ' A defaultLangSys offset of 0 means the script has no default language system.
                If dflt <> 0 Then langs.Add(so + dflt)
                Dim nlang = BigEndianReader.ReadUInt16(b, so + 2)
                For l = 0 To nlang - 1
                    langs.Add(so + BigEndianReader.ReadUInt16(b, so + 4 + l * 6 + 4))
                Next
                For Each lo In langs
                    ' A LangSys holds lookupOrder at 0, requiredFeatureIndex at 2, the feature
                    ' index count at 4 and the indices from 6.
                    Dim nf = BigEndianReader.ReadUInt16(b, lo + 2)
                    ' 0xFFFF marks no required feature; indices at or past the feature count are
                    ' ignored rather than looked up.
                    If nf <> &HFFFF AndAlso nf < nFeat AndAlso Not bengali.Contains(featTags(nf)) Then
                        bengali.Add(featTags(nf))
                    End If
                    Dim cnt = BigEndianReader.ReadUInt16(b, lo + 4)
                    For j = 0 To cnt - 1
                        Dim fi = BigEndianReader.ReadUInt16(b, lo + 6 + j * 2)
                        If fi < nFeat AndAlso Not bengali.Contains(featTags(fi)) Then bengali.Add(featTags(fi))
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Structurally validates a font file and reports an ordered list of
    ''' checks, each result one of pass, warn, fail or info.
    ''' </summary>
    Public Shared Function Validate(path As String, collectionIndex As Integer) As List(Of ValidationCheck)
        ' Checks are appended in the order they run, and the caller receives them in that order.
        Dim checks As New List(Of ValidationCheck)()
        ' The lambda captures the list, so each early Return still hands back every check added so
        ' far.
        Dim AddCheck = Sub(name As String, res As String, detail As String)
                           checks.Add(New ValidationCheck With {.Name = name, .Result = res, .Detail = detail})
                       End Sub
        ' Any exception becomes a final "Read file" failure appended after the checks already
        ' made.
        Try
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Dim fileLen = fs.Length

                ' --- file signature and collection header ---
                Dim hdr As Byte() = New Byte(11) {}
                ' This is the same 12-byte header as in ReadFaces; a collection additionally needs
                ' collectionIndex to choose the face to check.
                fs.Read(hdr, 0, 12)
                Dim recOffset As Long = 0
                If BigEndianReader.Tag4(hdr, 0) = "ttcf" Then
                    Dim numFonts = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(hdr, 8))
                    ' An index outside the collection produces a single failing check and ends
                    ' validation.
                    If collectionIndex < 0 OrElse collectionIndex >= numFonts Then
                        AddCheck("Collection face index", "fail", "Face index " & collectionIndex & " is outside the " & numFonts & "-face collection")
                        Return checks
                    End If
                    ' The offset entry for face i sits at 12 + 4 * i.
                    fs.Position = 12 + collectionIndex * 4
                    Dim ob As Byte() = New Byte(3) {}
                    fs.Read(ob, 0, 4)
                    ' recOffset stays 0 for a single-face file.
                    recOffset = BigEndianReader.ReadUInt32(ob, 0)
                    AddCheck("Collection header", "pass", numFonts & " faces; checking face " & collectionIndex)
                Else
                    ' Unlike ReadFaces, the typ1 tag is not accepted here.
                    If BigEndianReader.ReadUInt32(hdr, 0) = &H10000UI OrElse BigEndianReader.Tag4(hdr, 0) = "OTTO" OrElse BigEndianReader.Tag4(hdr, 0) = "true" Then
                        AddCheck("File signature", "pass", If(BigEndianReader.Tag4(hdr, 0) = "OTTO", "OpenType (CFF)", "TrueType / OpenType (glyf)"))
                    Else
                        AddCheck("File signature", "fail", "Not a recognised TrueType/OpenType font")
                        Return checks
                    End If
                End If

                ' --- table directory ---
                Dim d As Dictionary(Of String, TableRec)
                Try
                    ' Errors from ReadDirectory, such as a bad table count or a truncated
                    ' directory, end validation with a failing check.
                    d = ReadDirectory(fs, recOffset)
                Catch ex As Exception
                    AddCheck("Table directory", "fail", ex.Message)
                    Return checks
                End Try
                AddCheck("Table directory", "pass", d.Count & " tables listed")

                ' --- tables within the file, required tables present ---
                Dim overrun As New List(Of String)()
                ' A table whose declared end passes the file length is listed by its tag.
                For Each rt As TableRec In d.Values
                    If rt.Offset + rt.Length > fileLen Then overrun.Add(rt.Tag)
                Next
                If overrun.Count = 0 Then
                    AddCheck("Tables inside file", "pass", "Every table lies within the file")
                Else
                    AddCheck("Tables inside file", "fail", "Table(s) extend past the end of the file (truncated?): " & String.Join(", ", overrun))
                End If
                Dim missing As New List(Of String)()
                ' These are the seven tables the check treats as required; OS/2 and the outline
                ' tables are judged separately below.
                For Each req In {"cmap", "head", "hhea", "hmtx", "maxp", "name", "post"}
                    If Not d.ContainsKey(req) Then missing.Add(req)
                Next
                If missing.Count = 0 Then
                    AddCheck("Required tables", "pass", "cmap, head, hhea, hmtx, maxp, name, post all present")
                Else
                    AddCheck("Required tables", "fail", "Missing: " & String.Join(", ", missing))
                End If
                ' A missing OS/2 only warns, because ReadOneFace can still fill default values
                ' without it.
                AddCheck("OS/2 table", If(d.ContainsKey("OS/2"), "pass", "warn"), If(d.ContainsKey("OS/2"), "Present", "Missing; weight, width and metrics cannot be read reliably"))

                ' Outline tables pass, bitmap or colour tables are reported as info, and a face
                ' with neither fails.
                If d.ContainsKey("glyf") OrElse d.ContainsKey("CFF ") OrElse d.ContainsKey("CFF2") Then
                    AddCheck("Glyph outlines", "pass", If(d.ContainsKey("glyf"), "TrueType glyf outlines", "CFF outlines"))
                ElseIf d.ContainsKey("CBDT") OrElse d.ContainsKey("sbix") OrElse d.ContainsKey("EBDT") OrElse d.ContainsKey("COLR") Then
                    AddCheck("Glyph outlines", "info", "No outline table; this is a bitmap/colour font")
                Else
                    AddCheck("Glyph outlines", "fail", "No glyf or CFF table")
                End If

                ' --- head fields ---
                Dim head = ReadTable(fs, d, "head", 64)
                Dim loca32 = 0
                ' 54 bytes reach indexToLocFormat at 50; the magic number is at 12, and unitsPerEm
                ' at 18 must lie between 16 and 16384.
                If head IsNot Nothing AndAlso head.Length >= 54 Then
                    If BigEndianReader.ReadUInt32(head, 12) = &H5F0F3CF5UI Then
                        AddCheck("head magic number", "pass", "0x5F0F3CF5")
                    Else
                        AddCheck("head magic number", "fail", "Expected 0x5F0F3CF5")
                    End If
                    Dim units = BigEndianReader.ReadUInt16(head, 18)
                    AddCheck("unitsPerEm", If(units >= 16 AndAlso units <= 16384, "pass", "fail"), units.ToString())
                    ' indexToLocFormat 0 means 16-bit loca entries that store half the offset; any
                    ' other value means 32-bit entries. loca32 stays 0 when head is short.
                    loca32 = BigEndianReader.ReadInt16(head, 50)
                End If

                ' --- maxp: glyph count ---
                Dim maxp = ReadTable(fs, d, "maxp", 8)
                ' numGlyphs is 0 when maxp is missing or short, and that 0 turns off the loca and
                ' hmtx checks below.
                Dim numGlyphs = If(maxp IsNot Nothing AndAlso maxp.Length >= 6, BigEndianReader.ReadUInt16(maxp, 4), 0)
                If maxp IsNot Nothing Then AddCheck("Glyph count (maxp)", If(numGlyphs > 0, "pass", "fail"), numGlyphs & " glyphs")

                ' --- outline table sizes ---
                If d.ContainsKey("glyf") AndAlso d.ContainsKey("loca") AndAlso numGlyphs > 0 Then
                    ' loca holds numGlyphs + 1 entries, so 500 glyphs need 1002 bytes in the short
                    ' format and 2004 in the long one.
                    Dim nEntries = CLng(numGlyphs + 1) * If(loca32 = 0, 2, 4)
                    Dim rt = d("loca")
                    If rt.Length < nEntries Then
                        AddCheck("loca table size", "fail", "loca is " & rt.Length & " bytes; " & nEntries & " needed for " & numGlyphs & " glyphs")
                    Else
                        AddCheck("loca table size", "pass", "Covers all glyphs")
                        ' A loca running past the end of the file is reported above and not read.
                        If rt.Length <= 8 * 1024 * 1024 AndAlso rt.Offset + rt.Length <= fileLen Then
                            ' The 8 MB cap matches the size test above, so ld holds the entire
                            ' loca table.
                            Dim ld = ReadTable(fs, d, "loca", 8 * 1024 * 1024)
                            Dim prev = 0L
                            Dim ascending = True
                            Dim glyfLen = d("glyf").Length
                            ' The loop runs to numGlyphs inclusive, covering every entry; each
                            ' offset must be no smaller than the previous one and no larger than
                            ' the glyf length, and the first violation ends the scan.
                            For g = 0 To numGlyphs
                                Dim off = If(loca32 = 0, CLng(BigEndianReader.ReadUInt16(ld, g * 2)) * 2, CLng(BigEndianReader.ReadUInt32(ld, g * 4)))
                                If off < prev OrElse off > glyfLen Then
                                    ascending = False
                                    Exit For
                                End If
                                prev = off
                            Next
                            AddCheck("loca offsets", If(ascending, "pass", "fail"), If(ascending, "Ascending and inside glyf", "Offsets decrease or point past the glyf table"))
                        End If
                    End If
                End If

                ' --- hmtx covers the horizontal metrics ---
                If d.ContainsKey("hhea") AndAlso d.ContainsKey("hmtx") AndAlso numGlyphs > 0 Then
                    ' numberOfHMetrics is the 16-bit value at offset 34, so 36 bytes are needed.
                    Dim hhea = ReadTable(fs, d, "hhea", 64)
                    If hhea IsNot Nothing AndAlso hhea.Length >= 36 Then
                        Dim nLongHor = BigEndianReader.ReadUInt16(hhea, 34)
                        ' hmtx holds nLongHor 4-byte records (advance and side bearing), then one
                        ' 2-byte side bearing per remaining glyph; for example, 500 glyphs with
                        ' 300 long metrics need 1200 + 400 = 1600 bytes.
                        Dim needHmtx As Long = CLng(nLongHor) * 4 + Math.Max(0, numGlyphs - nLongHor) * 2
                        AddCheck("hmtx metrics", If(nLongHor >= 1 AndAlso nLongHor <= numGlyphs AndAlso d("hmtx").Length >= needHmtx, "pass", "fail"), If(nLongHor >= 1 AndAlso nLongHor <= numGlyphs AndAlso d("hmtx").Length >= needHmtx, nLongHor & " long metrics", "hmtx too short for hhea.numberOfHMetrics=" & nLongHor))
                    End If
                End If

                ' --- name table: presence and PostScript name rules ---
                Dim nm = ReadTable(fs, d, "name", 1 * 1024 * 1024)
                ' ReadNameRecords accepts Nothing and returns an empty dictionary; the name checks
                ' run only when the table exists, since its absence is already reported under
                ' required tables.
                Dim names = ReadNameRecords(nm)
                If nm IsNot Nothing Then
                    Dim essentials As New List(Of String)()
                    ' Either the legacy family ID 1 or the typographic family ID 16 satisfies the
                    ' family requirement.
                    If Not names.ContainsKey(1) AndAlso Not names.ContainsKey(16) Then essentials.Add("family")
                    If Not names.ContainsKey(4) Then essentials.Add("full name")
                    If Not names.ContainsKey(6) Then essentials.Add("PostScript name")
                    AddCheck("Name records", If(essentials.Count = 0, "pass", "warn"), If(essentials.Count = 0, "Family, full and PostScript names present", "Missing " & String.Join(", ", essentials)))
                    Dim psName As String = Nothing
                    If names.TryGetValue(6, psName) Then
                        ' The PostScript name must be at most 63 characters, each in the printable
                        ' ASCII range from "!" to "~", so a space or any non-ASCII character gives
                        ' a warning.
                        Dim good = psName.Length <= 63
                        For Each ch As Char In psName
                            If ch < "!"c OrElse ch > "~"c Then good = False
                        Next
                        AddCheck("PostScript name rules", If(good, "pass", "warn"), If(good, psName, "Name is longer than 63 chars or has non-ASCII/space characters: " & psName))
                    End If
                End If

                ' --- cmap: must provide a Unicode map ---
                Dim cm = ReadTable(fs, d, "cmap", 8 * 1024 * 1024)
                If cm IsNot Nothing Then
                    Dim maxGid = 0
                    ' This uses the same subtable choice as ReadOneFace; empty ranges mean no
                    ' supported subtable or no mapped code points.
                    Dim ranges = ParseCmap(cm, maxGid)
                    If ranges.Length = 0 Then
                        AddCheck("Unicode cmap", "fail", "No usable Unicode character map; text cannot be mapped to glyphs")
                    Else
                        AddCheck("Unicode cmap", "pass", "Maps " & CharTotal(ranges) & " code points")
                        If numGlyphs > 0 Then
                            ' Valid glyph IDs run from 0 to numGlyphs - 1, so a maxGid of 500 in a
                            ' 500-glyph font fails.
                            AddCheck("cmap glyph IDs", If(maxGid < numGlyphs, "pass", "fail"), If(maxGid < numGlyphs, "All mapped glyph IDs exist (max " & maxGid & " of " & numGlyphs & ")", "cmap points at glyph " & maxGid & " but the font has only " & numGlyphs & " glyphs"))
                        End If
                    End If
                End If

                ' --- table checksums ---
                Dim badSum As New List(Of String)()
                ' Counts tables over 24 MB, which are left out of the checksum test.
                Dim skipped As Integer = 0
                For Each rt As TableRec In d.Values
                    ' Tables running past the end of the file are skipped here because they were
                    ' already reported.
                    If rt.Offset + rt.Length <= fileLen Then
                        If rt.Length > 24 * 1024 * 1024 Then
                            skipped += 1
                            Continue For
                        End If
                        Dim tb = ReadTable(fs, d, rt.Tag, 24 * 1024 * 1024)
                        If tb IsNot Nothing Then
                            Dim sum As ULong = 0
                            ' The table is summed as big-endian 32-bit words, with the last word
                            ' zero-padded; for example, a 5-byte table adds a second word equal to
                            ' its fifth byte shifted left by 24.
                            For i = 0 To ((tb.Length + 3) And Not 3) - 1 Step 4
                                Dim word As UInteger = 0
                                For k = 0 To 3
                                    word = (word << 8) Or CUInt(If(i + k < tb.Length, tb(i + k), 0))
                                Next
                                ' The head checksum is defined with checkSumAdjustment, the word
                                ' at offset 8, counted as zero.
                                If rt.Tag = "head" AndAlso i = 8 Then word = 0
                                sum += word
                            Next
                            ' Comparing the low 32 bits of the ULong sum gives the sum modulo 2^32
                            ' that the directory stores.
                            If CUInt(sum And &HFFFFFFFFUL) <> rt.Checksum Then badSum.Add(rt.Tag)
                        End If
                    End If
                Next
                If badSum.Count = 0 Then
                    AddCheck("Table checksums", "pass", "All checked tables match their directory checksum" & If(skipped > 0, " (" & skipped & " very large table(s) skipped)", ""))
                Else
                    ' A mismatch only warns, as the detail text explains.
                    AddCheck("Table checksums", "warn", "Checksum mismatch in: " & String.Join(", ", badSum) & ". Many working fonts have stale checksums, so this alone is not proof of damage")
                End If

                ' --- fsType embedding permission ---
                Dim os2 = ReadTable(fs, d, "OS/2", 128)
                If os2 IsNot Nothing AndAlso os2.Length >= 10 Then
                    ' Only the low four bits are examined; combinations such as 0x000C fall to the
                    ' default case as "fsType 12". Only the restricted value 2 gives a warning.
                    Dim fsT = BigEndianReader.ReadUInt16(os2, 8) And &HF
                    Dim emb As String
                    Select Case fsT
                        Case 8 : emb = "Editable embedding allowed"
                        Case 4 : emb = "Preview & print embedding only"
                        Case 2 : emb = "Restricted license: embedding not permitted"
                        Case 0 : emb = "Installable embedding allowed"
                        Case Else : emb = "fsType " & fsT
                    End Select
                    AddCheck("Embedding permission (fsType)", If(fsT = 2, "warn", "info"), emb)
                End If
            End Using
        Catch ex As Exception
            ' The failure is appended after any checks that already ran, so partial results remain
            ' visible.
            AddCheck("Read file", "fail", ex.Message)
        End Try
        Return checks
    End Function

    ''' <summary>
    ''' Total number of codepoints covered by a range list.
    ''' </summary>
    Private Shared Function CharTotal(rg As Integer()) As Long
        ' The sum is kept as Long; for example, the ranges 0x20 to 0x7E and 0xA0 to 0xFF give 95 +
        ' 96 = 191.
        Dim t As Long = 0
        For i = 0 To rg.Length - 2 Step 2
            t += rg(i + 1) - rg(i) + 1
        Next
        Return t
    End Function


    ''' <summary>
    ''' Copies a single face out of a collection as a standalone sfnt: the face's
    ''' offset table and directory with renumbered table offsets, the collection
    ''' header dropped, and table data padded to four-byte boundaries.
    ''' </summary>
    Public Shared Function ExtractFace(path As String, collectionIndex As Integer) As Byte()
        ' Nothing is caught here, so invalid input surfaces to the caller as an exception.
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Dim hdr As Byte() = New Byte(11) {}
            fs.Read(hdr, 0, 12)
            Dim numFonts = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(hdr, 8))
            If BigEndianReader.Tag4(hdr, 0) <> "ttcf" OrElse collectionIndex < 0 OrElse collectionIndex >= numFonts Then
                Throw New InvalidDataException("Not a collection face")
            End If
            fs.Position = 12 + collectionIndex * 4
            Dim ob As Byte() = New Byte(3) {}
            fs.Read(ob, 0, 4)
            ' The face offset is absolute within the collection file.
            Dim off = CLng(BigEndianReader.ReadUInt32(ob, 0))
            fs.Position = off
            Dim sh As Byte() = New Byte(11) {}
            fs.Read(sh, 0, 12)
            ' The directory is copied verbatim, including tags, checksums and lengths; only the
            ' offset field of each record is rewritten below.
            Dim num = BigEndianReader.ReadUInt16(sh, 4)
            Dim dir As Byte() = New Byte(num * 16 - 1) {}
            fs.Read(dir, 0, dir.Length)
            Using ms As New MemoryStream()
                ' The output is the face's 12-byte offset table, then its directory starting at
                ' recPos, then the table data in directory order.
                ms.Write(sh, 0, 12)
                Dim recPos As Long = 12
                ms.Write(dir, 0, dir.Length)
                ' Table data starts right after the directory; with 10 tables that is 12 + 160 =
                ' 172, which is already a multiple of four.
                Dim pos = CLng(12 + num * 16)
                For i = 0 To num - 1
                    Dim o = CLng(BigEndianReader.ReadUInt32(dir, i * 16 + 8))
                    Dim len = BigEndianReader.ReinterpretAsInt32(BigEndianReader.ReadUInt32(dir, i * 16 + 12))
                    ' The length is read as signed, so a value that becomes negative, or a table
                    ' reaching past the file end, is rejected.
                    If len < 0 OrElse o < 0 OrElse o + len > fs.Length Then
                        Throw New InvalidDataException("Table extends past the end of the file")
                    End If
                    Dim b As Byte() = New Byte(len - 1) {}
                    fs.Position = o
                    Dim total = 0
                    ' Reading repeats until the table is complete; a short read leaves the rest of
                    ' the buffer as zeros.
                    While total < len
                        Dim n = fs.Read(b, total, len - total)
                        If n <= 0 Then Exit While
                        total += n
                    End While
                    ms.Position = pos
                    ms.Write(b, 0, len)
                    ' Padding rounds each table up to four bytes; for example, a 53-byte table
                    ' gets 3 zero bytes and the next table starts 56 bytes later.
                    Dim pad = ((len + 3) And Not 3) - len
                    If pad > 0 Then ms.Write(New Byte(pad - 1) {}, 0, pad)
                    ' Renumber the copied table's offset in the face directory.
                    ms.Position = recPos + i * 16 + 8
                    ' pos is written big-endian into bytes 8 to 11 of record i; for example, 172
                    ' becomes 00 00 00 AC.
                    ms.WriteByte(CByte((pos >> 24) And &HFF))
                    ms.WriteByte(CByte((pos >> 16) And &HFF))
                    ms.WriteByte(CByte((pos >> 8) And &HFF))
                    ms.WriteByte(CByte(pos And &HFF))
                    ' pos then advances by the padded length to where the next table will be
                    ' written.
                    pos += len + pad
                Next
                ' ToArray returns the whole buffer: header, patched directory and all table data.
                Return ms.ToArray()
            End Using
        End Using
    End Function

End Class
