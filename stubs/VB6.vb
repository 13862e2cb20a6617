' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library, not to be had here): only what Module1 calls.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>
    ''' A string that always holds exactly the length it was made with: padded with spaces or cut.
    ''' </summary>
    Public Class FixedLengthString
        Private ReadOnly Size As Integer
        Private Text As String

        Public Sub New(ByVal length As Integer)
            Size = length
            Value = ""
        End Sub

        Public Property Value As String
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Text = Left(value & Space(Size), Size)
            End Set
        End Property
    End Class

    Public Module Formatting
        Public Function Format(ByVal expression As Object, ByVal style As String) As String
            Return Strings.Format(expression, style)
        End Function
    End Module

End Namespace
