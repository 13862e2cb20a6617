Module Startup

    ''' <summary>
    ''' One line an argument: a path (it holds "\") gives the photo's pole number and shooting date,
    ''' anything else is a pole code and gives its position in world coordinates.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        For Each A As String In Args
            If InStr(A, "\") > 0 Then
                Console.WriteLine(A & vbTab & JPG電柱No(A) & vbTab & JPG撮影日時(A))
            Else
                Dim Y As Double = Fny(A)
                Dim X As Double = Fnx(A)
                Console.WriteLine(A & vbTab & 世界座標変換Y(Y, X) & vbTab & 世界座標変換X(Y, X))
            End If
        Next
    End Sub

End Module
