''' <summary>
''' Decodes big-endian integers, four-character ASCII tags and 16.16 fixed-point numbers from a byte
''' array at an offset. Out-of-range reads yield 0 or an empty string rather than throwing, and
''' ReadInt16 and Fixed inherit that through the unsigned readers. TableRec groups a tag, checksum,
''' offset and length.
''' </summary>
Friend Class TableRec
    Public Tag As String
    Public Checksum As UInteger
    Public Offset As Long
    Public Length As Long
End Class

Public Module BigEndianReader
    Public Function ReadUInt16(b As Byte(), o As Integer) As Integer
        If o < 0 OrElse o + 2 > b.Length Then Return 0
        Return (CInt(b(o)) << 8) Or CInt(b(o + 1))
    End Function

    Public Function ReadInt16(b As Byte(), o As Integer) As Integer
        Dim u As Integer = ReadUInt16(b, o)
        ' Two's complement: 0xFFFE reads as 65534, and 65534 - 65536 gives -2.
        If u < &H8000 Then Return u
        Return u - &H10000
    End Function

    Public Function ReadUInt32(b As Byte(), o As Integer) As UInteger
        If o < 0 OrElse o + 4 > b.Length Then Return 0UI
        Return (CUInt(b(o)) << 24) Or (CUInt(b(o + 1)) << 16) Or (CUInt(b(o + 2)) << 8) Or CUInt(b(o + 3))
    End Function

    Public Function Tag4(b As Byte(), o As Integer) As String
        If o < 0 OrElse o + 4 > b.Length Then Return ""
        Return System.Text.Encoding.ASCII.GetString(b, o, 4)
    End Function

    Public Function ReinterpretAsInt32(v As UInteger) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(v), 0)
    End Function

    Public Function Fixed(b As Byte(), o As Integer) As Double
        ' For example, 0x00018000 reads as 98304, and 98304 divided by 65536 gives 1.5.
        Return ReinterpretAsInt32(ReadUInt32(b, o)) / 65536.0R
    End Function
End Module
