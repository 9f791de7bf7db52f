Imports FontPreviewerPP

Public Class SfntFontTests

    <Fact>
    Public Sub ReadFaces_ReadsTheMetadataOfASingleFaceFont()
        ' A CollectionIndex of -1 marks a face read from a plain font file; faces inside a
        ' collection count from 0.
        Dim face = SfntFont.ReadFaces(Mono).Single()
        Assert.Equal("", face.ErrorText)
        Assert.Equal("DejaVu Sans Mono", face.Family)
        Assert.Equal("Book", face.Style)
        Assert.Equal(400, face.Weight)
        Assert.True(face.Monospace)
        Assert.Equal(-1, face.CollectionIndex)
        Assert.InRange(face.CharCount, 3000, 10000)
        Assert.Contains("latn", face.LayoutScripts)

        Dim bold = SfntFont.ReadFaces(SansBold).Single()
        Assert.Equal(700, bold.Weight)
        Assert.True(bold.Bold)
        Assert.False(bold.Monospace)
    End Sub

    <Fact>
    Public Sub ReadFaces_ReadsEachFaceOfACollection()
        Dim ttc = MakeCollection(Path.Combine(NewFolder(), "pair.ttc"), Sans, Mono)
        Dim faces = SfntFont.ReadFaces(ttc)
        Assert.Equal({"DejaVu Sans", "DejaVu Sans Mono"}, faces.Select(Function(f) f.Family))
        Assert.Equal({0, 1}, faces.Select(Function(f) f.CollectionIndex))
        Assert.All(faces, Sub(f) Assert.Equal("", f.ErrorText))
    End Sub

    <Fact>
    Public Sub ReadFaces_GivesOneErrorEntryForWebFontsAndOtherFiles()
        Dim dir = NewFolder()
        ' A file that is not a font still gives exactly one entry, which carries the error text.
        Dim woff = SfntFont.ReadFaces(WriteFile(Path.Combine(dir, "web.ttf"), BigEndian(4, &H774F4646L, 0, 0, 0))).Single()
        Assert.StartsWith("WOFF", woff.ErrorText)
        Dim other = SfntFont.ReadFaces(WriteFile(Path.Combine(dir, "notes.ttf"), Text.Encoding.ASCII.GetBytes("This is not a font at all"))).Single()
        Assert.Equal("Not a TrueType/OpenType font", other.ErrorText)
    End Sub

    <Fact>
    Public Sub Validate_PassesASoundFontAndFailsDamagedOnes()
        ' A sound font gets no check whose result is "fail"; each damaged copy below must turn a
        ' particular named check to fail.
        Assert.DoesNotContain(SfntFont.Validate(Sans, -1), Function(c) c.Result = "fail")

        Dim bytes = File.ReadAllBytes(Sans)
        ' Cutting the file in half leaves the offsets of the later tables past its end.
        Dim cut = WriteFile(Path.Combine(NewFolder(), "cut.ttf"), bytes.Take(bytes.Length \ 2).ToArray())
        Assert.Equal("fail", SfntFont.Validate(cut, -1).Single(Function(c) c.Name = "Tables inside file").Result)

        ' The same font stored with loca last and the file cut off before it.
        For t = 0 To BigEndianReader.ReadUInt16(bytes, 4) - 1
            ' Table records are 16 bytes each from offset 12, with the offset field 8 bytes in;
            ' setting loca's offset to the file length puts the whole table just past the end.
            If BigEndianReader.Tag4(bytes, 12 + t * 16) = "loca" Then Array.Copy(BigEndian(4, bytes.Length), 0, bytes, 12 + t * 16 + 8, 4)
        Next
        Dim noLoca = SfntFont.Validate(WriteFile(Path.Combine(NewFolder(), "noloca.ttf"), bytes), -1)
        ' The file itself still reads, so validation goes on as far as the table checksums instead
        ' of stopping at the read.
        Assert.DoesNotContain(noLoca, Function(c) c.Name = "Read file")
        Assert.Contains(noLoca, Function(c) c.Name = "Table checksums")

        Dim ttc = MakeCollection(Path.Combine(NewFolder(), "pair.ttc"), Sans, Mono)
        ' With two faces the valid indices are 0 and 1, so index 2 yields one failing check and no
        ' others.
        Dim outside = SfntFont.Validate(ttc, 2).Single()
        Assert.Equal("Collection face index", outside.Name)
        Assert.Equal("fail", outside.Result)
    End Sub

    <Fact>
    Public Sub ExtractFace_CutsOutAFaceThatReadsLikeItDoesInTheCollection()
        Dim dir = NewFolder()
        Dim ttc = MakeCollection(Path.Combine(dir, "pair.ttc"), Sans, Mono)
        Dim inside = SfntFont.ReadFaces(ttc)(1)
        ' The bytes for face 1 are written out and read back as an ordinary single-face font.
        Dim alone = SfntFont.ReadFaces(WriteFile(Path.Combine(dir, "mono.ttf"), SfntFont.ExtractFace(ttc, 1))).Single()
        Assert.Equal("", alone.ErrorText)
        ' Properties are looked up by name through reflection, so renaming one on FaceInfo makes
        ' GetProperty return Nothing and the test fail.
        For Each field In {"Family", "Style", "Weight", "Monospace", "NumGlyphs", "CharCount", "UnitsPerEm", "Version"}
            Dim p = GetType(FaceInfo).GetProperty(field)
            Assert.Equal(p.GetValue(inside), p.GetValue(alone))
        Next
        Assert.Equal(inside.LayoutScripts, alone.LayoutScripts)
        Assert.DoesNotContain(SfntFont.Validate(Path.Combine(dir, "mono.ttf"), -1), Function(c) c.Result = "fail")
    End Sub

    <Fact>
    Public Sub ParseCmap_Format4SplitsRunsAtGlyphZero()
        ' One segment U+0041..U+0044 through a glyph array (5, 0, 6, 7), then the sentinel.
        Dim subtable = BigEndian(2, 4, 40, 0, 4, 4, 1, 0, &H44, &HFFFF, 0, &H41, &HFFFF, 0, 1, 4, 0, 5, 0, 6, 7)
        ' The cmap header is version 0 with one encoding record (platform 3, encoding 1) whose
        ' subtable starts at offset 12, right after those 4 + 8 bytes.
        Dim cmap = BigEndian(2, 0, 1, 3, 1).Concat(BigEndian(4, 12)).Concat(subtable).ToArray()
        Dim maxGid As Integer
        ' Through the glyph array, U+0041→5, U+0042→0, U+0043→6 and U+0044→7; glyph 0 breaks the
        ' run, giving the pairs 41–41 and 43–44 with highest glyph 7, and the sentinel adds
        ' nothing.
        Assert.Equal({&H41, &H41, &H43, &H44}, SfntFont.ParseCmap(cmap, maxGid))
        Assert.Equal(7, maxGid)
    End Sub

    <Fact>
    Public Sub ParseCmap_Format12ReadsGroupsBeyondTheBmp()
        ' After the format and reserved words come the length 40, language 0 and two groups, each
        ' giving a start code, an end code and a start glyph.
        Dim subtable = BigEndian(2, 12, 0).Concat(BigEndian(4, 40, 0, 2, &H20, &H7E, 1, &H1F600, &H1F64F, 200)).ToArray()
        Dim cmap = BigEndian(2, 0, 1, 3, 10).Concat(BigEndian(4, 12)).Concat(subtable).ToArray()
        Dim maxGid As Integer
        Assert.Equal({&H20, &H7E, &H1F600, &H1F64F}, SfntFont.ParseCmap(cmap, maxGid))
        ' The second group ends 0x4F codes past its start, so its last glyph is 200 + 0x4F, above
        ' the first group's 1 + 0x5E.
        Assert.Equal(200 + &H4F, maxGid)
    End Sub

End Class
