Imports System.IO
Imports Xunit

' Module1 opens every photo as file number 1, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Module1Tests
    ''' <summary>
    ''' One temp folder serves all tests, and names such as ii.jpg are rewritten by more than one
    ''' test, which works only because the tests run one at a time.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "part-tests")).FullName

    ''' <summary>
    ''' Writes a small JPEG whose Exif APP1 segment is in byte order Order ("II" or "MM"): IFD0 holds
    ''' DateTime (0x132) and, with Gps, the GPS IFD pointer (0x8825) to GPSLatitude (2) and
    ''' GPSLongitude (4) at 43° 3' 43.56" N, 141° 21' 15.84" E. Jfif puts a JFIF APP0 segment first,
    ''' and Pad puts that many bytes before the date.
    ''' Returns the path with "\".
    ''' </summary>
    Private Shared Function Photo(Name As String, Order As String, Optional Gps As Boolean = True, Optional Jfif As Boolean = False, Optional Pad As Integer = 0) As String
        ' T is the TIFF block that follows "Exif\0\0", and every offset written below counts from
        ' its first byte, the byte-order mark.
        Dim T As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(Order))
        ' Put writes the low Size bytes of V, taking BitConverter's low-first order on a
        ' little-endian machine and reversing them for "MM".
        Dim Put = Sub(V As Long, Size As Integer)
                      Dim B = BitConverter.GetBytes(V).Take(Size).ToArray()
                      If Order = "MM" Then Array.Reverse(B)
                      T.AddRange(B)
                  End Sub
        Dim N = If(Gps, 2, 1)
        ' IFD0 starts at offset 8 and takes a 2-byte count, 12 bytes per entry and a 4-byte
        ' next-IFD offset. With Gps, N=2 gives DateAt=8+2+24+4=38, and GpsAt=38+20=58, just past
        ' the 19-character date and its null.
        Dim DateAt = 14 + N * 12 + Pad, GpsAt = DateAt + 20
        Put(42, 2) : Put(8, 4) : Put(N, 2)
        ' Each entry is tag, type, count and value or offset: the date is type 2 (ASCII) with
        ' count 20 and lies at DateAt.
        Put(&H132, 2) : Put(2, 2) : Put(20, 4) : Put(DateAt, 4)
        If Gps Then Put(&H8825, 2) : Put(4, 2) : Put(1, 4) : Put(GpsAt, 4)
        Put(0, 4)
        ' With Pad=0 this adds New Byte(-1) {}, an empty array.
        T.AddRange(New Byte(Pad - 1) {})
        T.AddRange(Text.Encoding.ASCII.GetBytes("2024:05:01 10:20:30" & vbNullChar))
        If Gps Then
            ' The GPS IFD takes 2+2*12+4=30 bytes, so latitude's three rationals (type 5) start at
            ' GpsAt+30 and end 24 bytes later, where longitude starts at GpsAt+54.
            Put(2, 2) : Put(2, 2) : Put(5, 2) : Put(3, 4) : Put(GpsAt + 30, 4)
            Put(4, 2) : Put(5, 2) : Put(3, 4) : Put(GpsAt + 54, 4) : Put(0, 4)
            ' These are numerator/denominator pairs: 43/1, 3/1, 4356/100 for latitude, then 141/1,
            ' 21/1, 1584/100.
            For Each V In {43, 1, 3, 1, 4356, 100, 141, 1, 21, 1, 1584, 100} : Put(V, 4) : Next
        End If
        ' The APP1 length counts its own 2 bytes and the 6 bytes of "Exif\0\0" as well as the TIFF
        ' block.
        Dim Length = T.Count + 8
        Dim Bytes As New List(Of Byte)({&HFF, &HD8})
        If Jfif Then Bytes.AddRange(JfifSegment)
        ' The segment length is written high byte first whatever Order is.
        Bytes.AddRange({&HFF, &HE1, Length \ 256, Length Mod 256})
        Bytes.AddRange(Text.Encoding.ASCII.GetBytes("Exif" & vbNullChar & vbNullChar))
        Bytes.AddRange(T)
        Bytes.AddRange({&HFF, &HD9})
        Return Save(Name, Bytes.ToArray())
    End Function

    Private Shared ReadOnly JfifSegment As Byte() = {&HFF, &HE0, 0, 16, &H4A, &H46, &H49, &H46, 0, 1, 1, 0, 0, 1, 0, 1, 0, 0}

    Private Shared Function Save(Name As String, Bytes As Byte()) As String
        Dim Target = Path.Combine(Folder, Name)
        File.WriteAllBytes(Target, Bytes)
        ' Startup and the functions under test treat an argument as a photo only when it holds
        ' "\".
        Return Target.Replace("/", "\")
    End Function

    ''' <summary>A photo cut short at 30 bytes, inside its first IFD entry.</summary>
    Private Shared Function Cut() As String
        ' The 30 bytes are 2 (SOI), 4 (APP1 marker and length), 6 ("Exif\0\0") and 8 (TIFF
        ' header), then 2 for the entry count and 8 bytes into the first 12-byte entry.
        Return Save("cut.jpg", File.ReadAllBytes(Photo("whole.jpg", "II").Replace("\", "/")).Take(30).ToArray())
    End Function

    Private Shared Function NoExif() As String
        Return Save("jfif-only.jpg", New Byte() {&HFF, &HD8}.Concat(JfifSegment).Concat(New Byte() {&HFF, &HD9}).ToArray())
    End Function

    <Fact>
    Sub PhotoGivesPoleNumber()
        Assert.Equal("414278-165646", JPG電柱No(Photo("ii.jpg", "II")))
        Assert.Equal("414278-165646", JPG電柱No(Photo("mm.jpg", "MM")))
        ' With Pad 33000 the date and GPS offsets pass 32767 and no longer fit a signed 16-bit
        ' value.
        Assert.Equal("414278-165646", JPG電柱No(Photo("far.jpg", "MM", Pad:=33000)))
    End Sub

    <Fact>
    Sub PoleNumberWithoutExifGpsOrPath()
        ' A photo that can't be read must not leave file number 1 open for the next one.
        Assert.ThrowsAny(Of Exception)(Function() JPG電柱No(Cut()))
        Assert.Equal("GPS情報なし", JPG電柱No(NoExif()))
        Assert.Equal("Exif-GPS情報なし", JPG電柱No(Photo("nogps.jpg", "II", Gps:=False)))
        Assert.Equal("", JPG電柱No("a.jpg"))
    End Sub

    <Fact>
    Sub PhotoGivesShootingDate()
        Assert.Equal("2024/05/01 10:20:30", JPG撮影日時(Photo("ii.jpg", "II")))
        Assert.Equal("2024/05/01 10:20:30", JPG撮影日時(Photo("mm.jpg", "MM")))
        Assert.Equal("2024/05/01 10:20:30", JPG撮影日時(Photo("far.jpg", "MM", Pad:=33000)))
        ' The date must still be found when another segment comes before APP1.
        Assert.Equal("2024/05/01 10:20:30", JPG撮影日時(Photo("jfif.jpg", "MM", Jfif:=True)))
    End Sub

    <Fact>
    Sub ShootingDateWithoutExifOrPath()
        Assert.ThrowsAny(Of Exception)(Function() JPG撮影日時(Cut()))
        Dim P = NoExif()
        ' Without Exif, the date is expected to be the file's last write time as CStr formats it.
        Assert.Equal(CStr(File.GetLastWriteTime(P.Replace("\", "/"))), JPG撮影日時(P))
        Assert.Equal("", JPG撮影日時("a.jpg"))
    End Sub

    <Fact>
    Sub PoleCodeGivesPosition()
        Dim Y As Double = Fny("A414278165646"), X As Double = Fnx("A414278165646")
        Assert.Equal(43.0596333, Y, 0.0000001)
        Assert.Equal(141.358075, X, 0.0000001)
        Assert.Equal(139.358075, CDbl(Fnx("A494278165646")), 0.0000001)
        Assert.Equal(43.0620985, 世界座標変換Y(Y, X), 0.0000005)
        Assert.Equal(141.3543938, 世界座標変換X(Y, X), 0.0000005)
    End Sub

    <Fact>
    Sub TokyoDatumAndBack()
        Dim Y As Double = 日本測地変換Y(35, 139), X As Double = 日本測地変換X(35, 139)
        Assert.Equal(34.9967137, Y, 0.0000001)
        Assert.Equal(139.0031145, X, 0.0000001)
        Assert.Equal(35, 世界座標変換Y(Y, X), 0.000001)
        Assert.Equal(139, 世界座標変換X(Y, X), 0.000001)
    End Sub

    <Fact>
    Sub PoleNumberRoundsToNearestStep()
        Assert.Equal("16100-000000", DentyuNo(141.124995, 40.499995))
    End Sub

    <Fact>
    Sub ByteSwapsAndUnsignedTags()
        ' &H8825S is a negative Short, so the swap must keep its bit pattern, and Sdd16 must read
        ' it as 34853.
        Assert.Equal(&H2588S, CBLB_Int(&H8825S))
        Assert.Equal(&H8801S, CBLB_Int(&H188S))
        Assert.Equal(&H78563412, CBLB_Long(&H12345678))
        Assert.Equal(&H80030201, CBLB_Long(&H1020380))
        Assert.Equal(34853, Sdd16(&H8825S))
        Assert.Equal(5, Sdd16(5S))
    End Sub

    <Fact>
    Sub MainPrintsPhotoAndPoleCodeLines()
        Dim P = Photo("main.jpg", "II")
        Dim Old = Console.Out, Out As New StringWriter
        Console.SetOut(Out)
        Try
            Startup.Main({P, "A414278165646"})
        Finally
            ' Restoring in Finally keeps later tests off the StringWriter even if Main throws.
            Console.SetOut(Old)
        End Try
        ' Splitting on both CR and LF and dropping empty entries makes the lines independent of
        ' the platform's newline.
        Dim Lines = Out.ToString().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(P & vbTab & "414278-165646" & vbTab & "2024/05/01 10:20:30", Lines(0))
        Dim F = Lines(1).Split(vbTab)
        Assert.Equal("A414278165646", F(0))
        Assert.Equal(43.0620985, CDbl(F(1)), 0.0000005)
        Assert.Equal(141.3543938, CDbl(F(2)), 0.0000005)
    End Sub
End Class
