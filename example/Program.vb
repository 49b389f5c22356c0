''' <summary>
''' Reads the map file named by the first argument, prints the tag and class counts and one line per
''' tag, and returns 1 when loadtags rejects the data.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim reader As New loadtags.TagReader
        reader.loadarray(args(0))
        Try
            reader.loadtags(args(0))
        Catch ex As InvalidDataException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("tags: " & reader.realtagcount & ", classes: " & reader.tagcount)
        For i As Integer = 0 To reader.realtagcount - 1
            ' TrimEnd strips the Chr(0) that ends each name.
            Console.WriteLine(reader.TagTag(i) & " " & Hex(reader.TagID(i)) & " " & reader.TagOffset(i) & " " & reader.TagMetaSize(i) & " " & reader.tagnames(i).TrimEnd(Chr(0)))
        Next
        Return 0
    End Function
End Module
