Imports System.IO

Public Class TagReader
    ''' <summary>
    ''' Parallel arrays indexed by tag order, filled by loadtags; each is sized realtagcount + 2, so
    ''' the last two slots stay empty.
    ''' </summary>
    Public TagID() As Double 'id vals
    Public TagOffset() As Double 'offval
    Public TagMetaSize() As Double
    Public TagTag() As String 'tagt,a,g
    Public tagnames() As String 'names of the tags
    Public RealTagOff As Long 'off of realtag
    ''' <summary>
    ''' Exclusive end: each entry is 16 bytes, so this is RealTagOff + realtagcount * 16.
    ''' </summary>
    Public endtagoFf As Long 'index file ends at this off actually
    Public tagcount As Long
    Public realtagcount As Long
    ''' <summary>
    ''' Whole map file as loaded by loadarray; every reader below indexes into it, so loadarray must
    ''' run before loadtags.
    ''' </summary>
    Public bytearray() As Byte
    ''' <summary>
    ''' Subtracted from an entry's stored address to get its position in bytearray.
    ''' </summary>
    Public secmagic As Long
    Public reflexiveamount As Long

    ' Chr needs the ANSI code pages (1252) for name bytes of 0x80 and above.
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    Private Function HexToDec(ByVal HexStr As String) As Double
        HexToDec = Val("&H" & HexStr) 'This line did it
    End Function
    ''' <summary>
    ''' Reads 4 bytes as a little-endian unsigned value: bytes 10 27 00 00 become "00002710", which
    ''' parses to 10000.
    ''' </summary>
    Private Function Load4Hex(ByRef offset As Double) As Double

        Dim hex1, hex2, hex3, hex4
        hex1 = Hex(bytearray(offset + 0))
        hex2 = Hex(bytearray(offset + 1))
        hex3 = Hex(bytearray(offset + 2))
        hex4 = Hex(bytearray(offset + 3))

        ' Padding keeps each byte at two digits; otherwise bytes 01 10 would join as "101" instead
        ' of "1001".
        If Len(hex1) = 1 Then hex1 = "0" & hex1
        If Len(hex2) = 1 Then hex2 = "0" & hex2
        If Len(hex3) = 1 Then hex3 = "0" & hex3
        If Len(hex4) = 1 Then hex4 = "0" & hex4
        Dim hexall
        hexall = hex4 & hex3 & hex2 & hex1
        Load4Hex = HexToDec(hexall)

    End Function

    Private Function load1string(ByVal offset As Long) As String
        Dim hexval As String
        ' Hex gives "0" for a zero byte, and sHexDecode still turns that single digit into Chr(0),
        ' the name terminator.
        hexval = Hex(bytearray(offset))
        Return sHexDecode(hexval)
    End Function

    Public Sub loadarray(ByVal path As String)
        Dim ByteReader As BinaryReader
        ByteReader = New BinaryReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        ' ReadBytes returns a new array, so this ReDim's allocation is replaced at once.
        ReDim bytearray(FileLen(path) - 1)
        ByteReader.BaseStream.Seek(0, SeekOrigin.Begin)
        bytearray = ByteReader.ReadBytes(FileLen(path))
        ByteReader.Close()
    End Sub

    ''' <summary>
    ''' Rewrites the file as the first offsetdec bytes of bytearray, then amount copies of addme,
    ''' then bytearray from offsetdec up to the file's current length; bytearray itself is left
    ''' unchanged and must still match the file.
    ''' </summary>
    Private Sub addbytes(ByVal offsetdec As Long, ByVal addme As Byte, ByVal amount As Long, ByVal path As String)
        If path = "" Then Exit Sub
        Dim trim As Long
        Dim flen = FileLen(path)
        Dim start(offsetdec - 1) As Byte
        Dim fin(flen - offsetdec - 1) As Byte
        For trim = 0 To offsetdec - 1
            start(trim) = bytearray(trim)
        Next
        trim = 0
        Dim y As Long
        y = 0
        For trim = offsetdec To flen - 1
            fin(y) = bytearray(trim)
            y = y + 1
        Next
        trim = 0
        Using FileWriter As BinaryWriter = New BinaryWriter(New FileStream(path, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite))
            FileWriter.BaseStream.Seek(0, SeekOrigin.Begin)
            FileWriter.Write(start)
            For trim = 0 To amount - 1
                FileWriter.Write(addme)
            Next
            FileWriter.Write(fin)
        End Using
    End Sub

    Public Sub loadtags(ByVal path As String)
        If path = "" Then Exit Sub
        Dim moving, entryoff As Long
        Dim namepos As Double
        moving = 0
        namepos = 0
        Dim ending As String = sHexDecode("00")
        Dim metaoff As Long = Load4Hex(16)
        Dim tagnamesoff As Long = Load4Hex(708) '0x2C4
        ' A 32-byte header sits at metaoff; tagcount 12-byte records follow, then the 16-byte tag
        ' entries.
        Dim firsttagoff As Object = metaoff + 32 'real_off
        Dim magic As Object = Load4Hex(metaoff) - firsttagoff
        Dim meta_offset As Object = Load4Hex(20) + metaoff
        Dim indexoff As Object = Load4Hex(metaoff + 8) - magic
        Dim tagmagic As Object = Load4Hex(indexoff + 8) - meta_offset
        secmagic = tagmagic
        tagcount = Load4Hex(metaoff + 4)
        ' Example: metaoff 1000 and tagcount 10 give 1000 + 32 + 120 = 1152.
        RealTagOff = metaoff + 32 + tagcount * 12
        realtagcount = Load4Hex(metaoff + 24)
        endtagoFf = (RealTagOff + realtagcount * 16)
        ' Integer division avoids overflowing realtagcount * 16 when the count is huge.
        If RealTagOff > bytearray.Length OrElse realtagcount > (bytearray.Length - RealTagOff) \ 16 Then
            Throw New InvalidDataException("Tag index extends past the end of the map file.")
        End If
        ReDim TagTag(realtagcount + 1)
        ReDim TagID(realtagcount + 1)
        ReDim TagOffset(realtagcount + 1)
        ReDim TagMetaSize(realtagcount + 1)
        ReDim tagnames(realtagcount + 1)
        For entryoff = RealTagOff To endtagoFf - 1 Step 16
            Dim str As String = "dont skip the fucking do until"
            ' Hex of the value lists the bytes in reverse file order, so the four-byte class is
            ' decoded back to characters in that reversed order.
            Dim tagt As Object = sHexDecode(Hex(Load4Hex(entryoff + 0)))
            ' Converts the stored address into an offset in bytearray using the magic derived
            ' above.
            Dim offvall As Object = Load4Hex(entryoff + 8) - tagmagic
            Dim metasi As Object = Load4Hex(entryoff + 12)
            Dim id As Object = Load4Hex(entryoff + 4)
            Dim names As String = ""
            ' The terminator is appended before the test ends the loop, so each stored name keeps
            ' its trailing Chr(0).
            While str <> ending
                If tagnamesoff + namepos >= bytearray.Length Then
                    Throw New InvalidDataException("Tag name extends past the end of the map file.")
                End If
                str = load1string(tagnamesoff + namepos)
                names = names & str
                ' namepos is never reset, so each tag's name is read from just after the previous
                ' name's terminator.
                namepos = namepos + 1
            End While
            TagTag(moving) = tagt
            TagID(moving) = id
            tagnames(moving) = names
            TagOffset(moving) = offvall
            TagMetaSize(moving) = metasi
            names = ""
            moving = moving + 1
        Next
    End Sub
    ''' <summary>
    ''' Each character becomes two hex digits, padded like Load4Hex; empty input returns Nothing.
    ''' </summary>
    Private Function sHexEncode(ByRef sData As String) As String
        Dim lCount As Short
        Dim sThisChar As String
        Dim sReturn As String = Nothing

        'Convert the string to numeric codes
        For lCount = 1 To Len(sData)
            sThisChar = Hex(Asc(Mid$(sData, lCount, 1)))
            If Len(sThisChar) = 1 Then
                sThisChar = "0" & sThisChar
            End If
            sReturn = sReturn & sThisChar
        Next

        sHexEncode = sReturn

    End Function

    'Convert a string of hex codes to a character string
    Private Function sHexDecode(ByRef sData As String) As String
        Dim lCount As Short
        Dim sReturn As String = Nothing
        Dim sThisChar As String

        'Convert the string to characters
        For lCount = 1 To Len(sData) Step 2
            ' Reads two digits at a time, so an odd-length input ends with a one-digit code.
            sThisChar = Chr(CInt("&H" & Mid(sData, lCount, 2)))
            sReturn = sReturn & sThisChar
        Next

        sHexDecode = sReturn

    End Function

End Class
