''' <summary>
''' Builds small map files byte by byte and checks what TagReader parses from them. WriteMap lays
''' out the header fields, the index, three tag entries and the names table in a temporary file.
''' Load runs loadarray and then loadtags on that file, the same order Program uses. One fact checks
''' every parsed value. Two others check that a tag count reaching past the file end, or a last name
''' with no terminator, raises InvalidDataException.
''' </summary>
Public Class TagReaderTests
    Private Const Magic As Integer = &H40440000
    Private Const FirstMeta As Integer = &H40440A00

    ' Writes a map with its index at 720 (2 class records, then 16-byte tag entries at 776) and
    ' the names table at 824; the first tag's meta follows the 256-byte index, at 976.
    Private Shared Function WriteMap(ByVal count As Integer, ByVal names() As Byte, ByVal length As Integer) As String
        ' The 976 bytes end exactly where the first meta would begin.
        Dim map(975) As Byte
        Put(map, 16, 720)
        Put(map, 20, &H100)
        Put(map, 708, 824)
        Put(map, 720, Magic)
        Put(map, 724, 2)
        Put(map, 728, Magic + 24)
        Put(map, 744, count)
        Dim classes() As String = {"bitm", "snd!", "ustr"}
        ' Meta offsets run 976, then 976 + 2571 = 3547, then 3547 + 16 = 3563.
        Dim sizes() As Integer = {&HA0B, &H10, &HA}
        Dim meta As Integer = FirstMeta
        For i As Integer = 0 To 2
            Dim entry As Integer = 776 + i * 16
            For c As Integer = 0 To 3
                ' Characters go in reversed, so bitm is stored as mtib.
                map(entry + c) = Asc(classes(i)(3 - c))
            Next
            ' Steps of &H10001 give E174000A, E175000B and E176000C.
            Put(map, entry + 4, &HE174000A + i * &H10001)
            Put(map, entry + 8, meta)
            Put(map, entry + 12, sizes(i))
            meta += sizes(i)
        Next
        Array.Copy(names, 0, map, 824, names.Length)
        ' Cuts the file short, or pads it with zero bytes, to the requested length.
        ReDim Preserve map(length - 1)
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllBytes(path, map)
        Return path
    End Function

    Private Shared Sub Put(ByVal map() As Byte, ByVal offset As Integer, ByVal value As Integer)
        BitConverter.GetBytes(value).CopyTo(map, offset)
    End Sub

    Private Shared Function Load(ByVal path As String) As loadtags.TagReader
        Dim reader As New loadtags.TagReader
        reader.loadarray(path)
        reader.loadtags(path)
        Return reader
    End Function

    ''' <summary>
    ''' Latin1 keeps é as one byte, so the table is three 5-byte names, 15 bytes in all.
    ''' </summary>
    Private Shared ReadOnly Names() As Byte = Text.Encoding.Latin1.GetBytes("ui\a" & Chr(0) & "caf" & ChrW(&HE9) & Chr(0) & "menu" & Chr(0))

    <Fact>
    Public Sub ReadsEveryTagOfTheIndex()
        Dim reader = Load(WriteMap(3, Names, 976))
        Assert.Equal(2, reader.tagcount)
        Assert.Equal(3, reader.realtagcount)
        Assert.Equal(776, reader.RealTagOff)
        Assert.Equal(824, reader.endtagoFf)
        Assert.Equal(FirstMeta - 976, reader.secmagic)
        Assert.Equal({"bitm", "snd!", "ustr"}, reader.TagTag.Take(3))
        ' Val reads eight hex digits as a 32-bit Integer, as the literals below are.
        Assert.Equal({CDbl(&HE174000A), &HE175000B, &HE176000C}, reader.TagID.Take(3))
        Assert.Equal({976.0, 3547.0, 3563.0}, reader.TagOffset.Take(3))
        Assert.Equal({2571.0, 16.0, 10.0}, reader.TagMetaSize.Take(3))
        Assert.Equal({"ui\a" & Chr(0), "caf" & ChrW(&HE9) & Chr(0), "menu" & Chr(0)}, reader.tagnames.Take(3))
    End Sub

    <Fact>
    Public Sub ThrowsWhenTheTagCountReachesPastTheEnd()
        ' Thirteen entries starting at 776 would end at 984, past the 976-byte file.
        Dim path As String = WriteMap(13, Names, 976)
        Dim ex = Assert.Throws(Of InvalidDataException)(Sub() Load(path))
        Assert.Contains("Tag index", ex.Message)
    End Sub

    <Fact>
    Public Sub ThrowsWhenTheLastNameHasNoEnd()
        ' Drops the final Chr(0), which leaves menu with no terminator.
        Dim path As String = WriteMap(3, Names, 824 + Names.Length - 1)
        Dim ex = Assert.Throws(Of InvalidDataException)(Sub() Load(path))
        Assert.Contains("Tag name", ex.Message)
    End Sub
End Class
