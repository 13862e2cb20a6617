' Reads the GPS position or the recorded date from a JPEG's Exif block by walking its TIFF
' directories with VB file-number I/O. It also turns a latitude and longitude into a digit code
' built from successive fractional digits. JPG電柱No and JPG撮影日時 each open file number 1 in binary
' mode and read the byte-order mark. For "MM" files they swap every 16- and 32-bit field through
' CBLB_Int and CBLB_Long before use, while "II" files are used as read. Sdd16 lets negative Short
' tag numbers be compared with values such as &H8825. Both readers claim file number 1, so neither
' can run while that number is already open.
Imports Microsoft.VisualBasic.Compatibility

Module Module1

    Public Const π = 3.1415927!

    Public Rs As Short = 1440
    Public Ltmp(1) As Short

    Public Span, Temp As Single

    Public KMax, Kmin As Short
    Public N, Siz As Short
    Public Kyori, Takasa As Short

    Public Line_1(1) As Line
    Public Line_2(7) As Line
    Public Line_3(1) As Line
    Public Line_4(7) As Line
    Public Line_5(50) As Line
    Public Line_6(50) As Line
    Public Line_7(50) As Line
    Public Line_8(50) As Line

    Public RpN As Short

    Public Rx(,) As Single
    Public Line_0 As Line
    '---------------------------------------------------------------------------
    Public Structure Line
        Dim X1 As Short
        Dim X2 As Short
        Dim Y1 As Short
        Dim Y2 As Short
        Dim Visible As Boolean
    End Structure





    '---------------------------------------------------------------------------
    Public Structure Tag
        ''' <summary>
        ''' Twelve bytes in all, two Shorts then two Integers, which is why entries are read at
        ''' steps of 12; the code tests Tg(0) as the tag number and takes Dt(1) as the value or
        ''' offset.
        ''' </summary>
        <VBFixedArray(1)> Dim Tg() As Short
        <VBFixedArray(1)> Dim Dt() As Integer
        Public Sub Initialize()
            ReDim Tg(1)
            ReDim Dt(1)
        End Sub
    End Structure


    ''' <summary>
    ''' Swaps the two bytes of a 16-bit value through its hex text: &amp;H1234 gives "1234",
    ''' rearranged to "3412", so the result is &amp;H3412; the "000" prefix pads short hex to four
    ''' digits.
    ''' </summary>
    Public Function CBLB_Int(ByRef Dt As Short) As Short
        Dim G As New VB6.FixedLengthString(4)
        G.Value = Right("000" & Hex(Dt), 4)
        CBLB_Int = Val("&H" & Right(G.Value, 2) & Left(G.Value, 2))
    End Function
    ''' <summary>
    ''' Reverses the four bytes of a 32-bit value the same way: &amp;H01020304 is padded to
    ''' "01020304" and rebuilt as "04030201"; Convert.ToInt32 with base 16 reads all eight digits as
    ''' two's complement, so a set top bit gives a negative result.
    ''' </summary>
    Public Function CBLB_Long(ByRef Dt As Integer) As Integer
        Dim G As New VB6.FixedLengthString(8)
        G.Value = Right("0000000" & Hex(Dt), 8)
        CBLB_Long = Convert.ToInt32(Mid(G.Value, 7, 2) & Mid(G.Value, 5, 2) & Mid(G.Value, 3, 2) & Mid(G.Value, 1, 2), 16)

    End Function
    ''' <summary>
    ''' Reinterprets a signed 16-bit value as unsigned 0..65535, e.g. -30683 becomes 34853, which is
    ''' &amp;H8825, so tag numbers above &amp;H7FFF compare correctly.
    ''' </summary>
    Public Function Sdd16(ByRef Dt As Short) As Integer
        If Dt < 0 Then
            Sdd16 = 65536 + Dt
            Exit Function
        End If

        Sdd16 = Dt
    End Function

    ''' <summary>
    ''' Builds a number from single digits of G at positions 3, 5, 7 and 9 and the pair at 12-13: a
    ''' 9 at position 3 gives 139, any other digit d gives 140 + d, and the rest add (d5*10000 +
    ''' d7*1000 + d9*100 + pair)/80000; the Double is returned as text.
    ''' </summary>
    Public Function Fnx(ByRef G As String) As String
        Dim XX As Double
        If Val(Mid(G, 3, 1)) = 9 Then
            XX = 130
        Else
            XX = 140
        End If
        XX = XX + Val(Mid(G, 3, 1))
        XX = XX + (Val(Mid(G, 5, 1)) * 10000 + Val(Mid(G, 7, 1)) * 1000 + Val(Mid(G, 9, 1)) * 100 + Val(Mid(G, 12, 2))) / 80000
        Fnx = XX

    End Function
    ''' <summary>
    ''' Same scheme for the other axis: the digit at position 2 times 2/3, plus (d4*10000 + d6*1000
    ''' + d8*100 + pair at 10-11)/120000, plus 40, returned as text.
    ''' </summary>
    Public Function Fny(ByRef G As String) As String
        Dim YY As Double
        YY = Val(Mid(G, 2, 1)) * 2 / 3 + (Val(Mid(G, 4, 1)) * 10000 + Val(Mid(G, 6, 1)) * 1000 + Val(Mid(G, 8, 1)) * 100 + Val(Mid(G, 10, 2))) / 120000
        Fny = YY + 40
    End Function

    ''' <summary>
    ''' Py becomes (Py-40)*3/2 and Px keeps only its last integer digit; each fractional part is
    ''' then cut into one base-8 digit, two decimal digits and a two-digit pair. The first six
    ''' digits interleave the two axes and pass through Val, so leading zeros drop; the rest follow
    ''' a dash. Px and Py are ByRef and are left holding leftover fractions, so callers should not
    ''' reuse them.
    ''' </summary>
    Public Function DentyuNo(ByRef Px As Double, ByRef Py As Double) As String
        Dim Ka(4), Sha(4) As Short
        Dim HTX As Integer

        ' Adding half of 1/80000, the smallest step of the Px digits, makes the truncating Int
        ' calls round to nearest.
        Px = Px + 0.00000625
        Py = Py + 0.00000625

        ' Example: Py 40.9 and Px 139.7 give Ka 1, 2, 8 and Sha 9, 5, 6, so the part before the
        ' dash is 192586.
        Ka(0) = Int((Py - 40) * 3 / 2)
        Py = (Py - 40) * 3 / 2 - Int((Py - 40) * 3 / 2)

        Ka(1) = Int(Py * 8)
        Py = Py * 8 - Int(Py * 8)
        Ka(2) = Int(Py * 10)
        Py = Py * 10 - Int(Py * 10)
        Ka(3) = Int(Py * 10)
        Py = Py * 10 - Int(Py * 10)
        Ka(4) = Int(Py * 100)

        Sha(0) = Int(Px) Mod 10  '（123の部分)
        Px = Px - Int(Px)
        Sha(1) = Int(Px * 8)
        Px = Px * 8 - Int(Px * 8)
        Sha(2) = Int(Px * 10)
        Px = Px * 10 - Int(Px * 10)
        Sha(3) = Int(Px * 10)
        Px = Px * 10 - Int(Px * 10)
        Sha(4) = Int(Px * 100)

        HTX = Val(Ka(0) & Sha(0) & Ka(1) & Sha(1) & Ka(2) & Sha(2))
        DentyuNo = HTX & "-" & Ka(3) & Sha(3) & VB6.Format(Ka(4), "00") & VB6.Format(Sha(4), "00")

    End Function
    ''' <summary>
    ''' Both pairs apply first-order linear corrections with the same coefficients and opposite
    ''' signs, so applying one pair after the other nearly returns the input.
    ''' </summary>
    Public Function 世界座標変換Y(ByRef Y As Double, ByRef X As Double) As Double
        Return Y - 0.00010695 * Y + 0.000017464 * X + 0.0046017
    End Function
    Public Function 世界座標変換X(ByRef Y As Double, ByRef X As Double) As Double
        Return X - 0.000046038 * Y - 0.000083043 * X + 0.01004
    End Function

    Public Function 日本測地変換Y(ByRef Y As Double, ByRef X As Double) As Double
        Return Y + Y * 0.00010696 - X * 0.000017467 - 0.004602
    End Function
    Public Function 日本測地変換X(ByRef Y As Double, ByRef X As Double) As Double
        Return X + Y * 0.000046047 + X * 0.000083049 - 0.010041
    End Function

    ''' <summary>
    ''' Returns "" when the path has no backslash, "GPS情報なし" when no Exif mark is at byte 7,
    ''' "Exif-GPS情報なし" when no latitude entry is found, and otherwise the DentyuNo code. Positions
    ''' are 1-based and the TIFF header starts at byte 13, so every Exif offset is added to 13: the
    ''' first directory's count sits at 13+ExifPointer, and its entries start two bytes later.
    ''' </summary>
    Public Function JPG電柱No(ByRef FName As String) As String
        If InStr(FName, "\") = 0 Then
            JPG電柱No = ""
            Exit Function
        End If
        Dim ExifMark As New VB6.FixedLengthString(4)
        Dim ByteOrder As New VB6.FixedLengthString(2)
        JPG電柱No = "GPS情報なし"
        Dim Latitude(1), Longitude(1) As Double
        Dim Ibuf(5) As Integer
        Dim ExifPointer As Integer = 0

        Dim ExifTag As Tag
        Dim GPSTag As Tag
        Dim GPSPointer As Integer = 0
        Dim LongitudePointer, LatitudePointer As Integer
        LongitudePointer = 0

        Dim TagCount As Short
        FileOpen(1, FName, OpenMode.Binary)
        Try
            '1.JPEG

            FileGet(1, ExifMark.Value, 7)
            If ExifMark.Value <> "Exif" Then
                FileClose(1)
                Exit Function
            End If
            JPG電柱No = "Exif-GPS情報なし"
            FileGet(1, ByteOrder.Value, 13) '8で"II"になる
            If ByteOrder.Value = "II" Then
                FileGet(1, ExifPointer, 17) '28で”MM”17
                FileGet(1, TagCount, 17 + ExifPointer - 4)
                For I = 0 To TagCount - 1
                    FileGet(1, ExifTag, 17 + ExifPointer - 2 + I * 12)
                    ' &H8825 is the Exif tag whose value is the offset of the GPS directory; the
                    ' loop keeps the last match.
                    If Sdd16(ExifTag.Tg(0)) = &H8825 Then
                        GPSPointer = ExifTag.Dt(1)
                    End If
                Next
                If GPSPointer > 0 Then
                    ' The GPS directory count is not read; up to 27 entries are scanned from
                    ' 13+GPSPointer+2, stopping at tag 4, longitude, while tag 2, latitude, is
                    ' recorded on the way.
                    For I = 0 To 26
                        FileGet(1, GPSTag, 15 + GPSPointer + I * 12)
                        If Sdd16(GPSTag.Tg(0)) = 2 Then
                            LatitudePointer = GPSTag.Dt(1)
                        ElseIf Sdd16(GPSTag.Tg(0)) = 4 Then
                            LongitudePointer = GPSTag.Dt(1)
                            Exit For
                        End If
                    Next
                End If
                If LatitudePointer > 0 Then
                    FileGet(1, Ibuf, 13 + LatitudePointer)
                    ' Each coordinate is three rationals read as six Integers for degrees, minutes
                    ' and seconds, e.g. 35/1, 30/1, 1800/100 give 35 + 30/60 + 18/3600 = 35.505.
                    Latitude(0) = Ibuf(0) / Ibuf(1) + Ibuf(2) / Ibuf(3) / 60 + Ibuf(4) / Ibuf(5) / 3600
                    FileGet(1, Ibuf, 13 + LongitudePointer)
                    Longitude(0) = Ibuf(0) / Ibuf(1) + Ibuf(2) / Ibuf(3) / 60 + Ibuf(4) / Ibuf(5) / 3600
                Else
                    FileClose(1)
                    Exit Function
                End If
            ElseIf ByteOrder.Value = "MM" Then
                FileGet(1, ExifPointer, 17) '28で”MM”17
                ' Big-endian files store every field byte-reversed, so the pointer, the count and
                ' each entry are swapped before use, mirroring the little-endian path.
                ExifPointer = CBLB_Long(ExifPointer)
                FileGet(1, TagCount, 17 + ExifPointer - 4)
                TagCount = CBLB_Int(TagCount)
                For I = 0 To TagCount - 1
                    FileGet(1, ExifTag, 17 + ExifPointer - 2 + I * 12)
                    For K = 0 To 1
                        ExifTag.Tg(K) = CBLB_Int(ExifTag.Tg(K))
                        ExifTag.Dt(K) = CBLB_Long(ExifTag.Dt(K))
                    Next
                    If Sdd16(ExifTag.Tg(0)) = &H8825 Then
                        GPSPointer = ExifTag.Dt(1)
                    End If
                Next
                If GPSPointer > 0 Then
                    For I = 0 To 26
                        FileGet(1, GPSTag, 15 + GPSPointer + I * 12)
                        For K = 0 To 1
                            GPSTag.Tg(K) = CBLB_Int(GPSTag.Tg(K))
                            GPSTag.Dt(K) = CBLB_Long(GPSTag.Dt(K))
                        Next
                        If Sdd16(GPSTag.Tg(0)) = 2 Then
                            LatitudePointer = GPSTag.Dt(1)
                        ElseIf Sdd16(GPSTag.Tg(0)) = 4 Then
                            LongitudePointer = GPSTag.Dt(1)
                            Exit For
                        End If
                    Next
                End If
                If LatitudePointer > 0 Then
                    FileGet(1, Ibuf, 13 + LatitudePointer)
                    For K = 0 To 5
                        Ibuf(K) = CBLB_Long(Ibuf(K))
                    Next

                    Latitude(0) = Ibuf(0) / Ibuf(1) + Ibuf(2) / Ibuf(3) / 60 + Ibuf(4) / Ibuf(5) / 3600
                    FileGet(1, Ibuf, 13 + LongitudePointer)
                    For K = 0 To 5
                        Ibuf(K) = CBLB_Long(Ibuf(K))
                    Next
                    Longitude(0) = Ibuf(0) / Ibuf(1) + Ibuf(2) / Ibuf(3) / 60 + Ibuf(4) / Ibuf(5) / 3600
                Else
                    FileClose(1)
                    Exit Function
                End If
            End If
        Finally
            FileClose(1)
        End Try
        ' Both conversions must read the unconverted Latitude(0) and Longitude(0), which is why the
        ' results go to index 1.
        Longitude(1) = 日本測地変換X(Latitude(0), Longitude(0))
        Latitude(1) = 日本測地変換Y(Latitude(0), Longitude(0))
        JPG電柱No = DentyuNo(Longitude(1), Latitude(1))

    End Function
    ''' <summary>
    ''' Returns the Exif date text with its date colons turned into slashes. When Exif is not at
    ''' byte 7, the file's modification time becomes the fallback and the search repeats 18 bytes
    ''' later, the size of a minimal JFIF APP0 segment; IX carries that shift into every later
    ''' offset. A file with Exif at byte 7 but no date tag yields "情報なし".
    ''' </summary>
    Public Function JPG撮影日時(ByRef FName As String) As String
        If InStr(FName, "\") = 0 Then
            JPG撮影日時 = ""
            Exit Function
        End If
        Dim ExifMark As New VB6.FixedLengthString(4)
        Dim ByteOrder As New VB6.FixedLengthString(2)
        Dim IX As Integer = 0
        JPG撮影日時 = "情報なし"
        Dim TagCount As Short
        Dim ExifPointer As Integer = 0

        Dim ExifTag As Tag
        Dim DatePointer As Integer = 0
        Dim BSeek(18) As Byte
        FileOpen(1, FName, OpenMode.Binary)
        Try
            '1.JPEG
            FileGet(1, ExifMark.Value, 7)
            If ExifMark.Value <> "Exif" Then
                JPG撮影日時 = FileDateTime(FName)
                IX = 18
                FileGet(1, ExifMark.Value, 7 + IX)
                If ExifMark.Value <> "Exif" Then
                    FileClose(1)
                    Exit Function
                End If
            End If

            FileGet(1, ByteOrder.Value, 13 + IX) '8で"II"になる

            If ByteOrder.Value = "II" Then
                FileGet(1, ExifPointer, 17 + IX) '28で”MM”17
                FileGet(1, TagCount, 17 + ExifPointer - 4 + IX)
                For I = 0 To TagCount - 1
                    FileGet(1, ExifTag, 17 + ExifPointer - 2 + I * 12 + IX)
                    ' &H132 is the Exif date-time tag; its value is a "YYYY:MM:DD hh:mm:ss" string
                    ' of 19 characters at 13+DatePointer+IX, read into the 19-byte BSeek.
                    If Sdd16(ExifTag.Tg(0)) = &H132 Then
                        DatePointer = ExifTag.Dt(1)
                        Exit For
                    End If
                Next
                If DatePointer > 0 Then
                    FileGet(1, BSeek, 13 + DatePointer + IX)
                    JPG撮影日時 = ToStr(BSeek)
                End If
                FileClose(1)
            Else
                If ByteOrder.Value = "MM" Then

                    FileGet(1, ExifPointer, 17 + IX) '28で”MM”17
                    ExifPointer = CBLB_Long(ExifPointer)
                    FileGet(1, TagCount, 17 + ExifPointer - 4 + IX)
                    TagCount = CBLB_Int(TagCount)
                    For I = 0 To TagCount - 1
                        FileGet(1, ExifTag, 17 + ExifPointer - 2 + I * 12 + IX)
                        For K = 0 To 1
                            ExifTag.Tg(K) = CBLB_Int(ExifTag.Tg(K))
                            ExifTag.Dt(K) = CBLB_Long(ExifTag.Dt(K))
                        Next
                        If Sdd16(ExifTag.Tg(0)) = &H132 Then
                            DatePointer = ExifTag.Dt(1)
                        End If
                    Next

                    If DatePointer > 0 Then
                        FileGet(1, BSeek, 13 + DatePointer + IX)
                        JPG撮影日時 = ToStr(BSeek)
                    End If

                End If
                FileClose(1)
            End If
        Finally
            FileClose(1)
        End Try

    End Function

    Private Function ToStr(ByRef b() As Byte) As String
        Dim I As Integer
        Dim K As Object
        ToStr = ""
        I = 1
        For K = LBound(b) To UBound(b)
            If Chr(b(K)) = ":" And I < 3 Then
                ToStr = ToStr & "/"
                I = I + 1
            Else
                ToStr = ToStr & Chr(b(K))
            End If
        Next

    End Function

End Module
