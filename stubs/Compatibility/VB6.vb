' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility): the members
' that TCmaint calls, with VB6's meaning.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ' On a date, "mm" is the month and "nn" the minutes; a number or a numeric string is
        ' formatted as a number.
        Public Function Format(ByVal Expression As Object, ByVal Style As String) As String
            If TypeOf Expression Is Date Then
                Style = Style.Replace("mm", "MM").Replace("nn", "mm")
            ElseIf TypeOf Expression Is String AndAlso IsNumeric(Expression) Then
                Expression = CDbl(Expression)
            End If
            Format = Strings.Format(Expression, Style)
        End Function

        Private Function TwipsPerPixelX() As Single
            Using g As Global.System.Drawing.Graphics = Global.System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                TwipsPerPixelX = 1440 / g.DpiX
            End Using
        End Function

        Private Function TwipsPerPixelY() As Single
            Using g As Global.System.Drawing.Graphics = Global.System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                TwipsPerPixelY = 1440 / g.DpiY
            End Using
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            TwipsToPixelsX = X / TwipsPerPixelX()
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            TwipsToPixelsY = Y / TwipsPerPixelY()
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            PixelsToTwipsX = X * TwipsPerPixelX()
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            PixelsToTwipsY = Y * TwipsPerPixelY()
        End Function

    End Module

    ' A string kept at a fixed length: its Value is padded with spaces or cut.
    Public Class FixedLengthString

        Private ReadOnly longueur As Integer
        Private valeur As String

        Public Sub New(ByVal MaxChars As Integer)
            longueur = MaxChars
            Value = ""
        End Sub

        Public Property Value As String
            Get
                Value = valeur
            End Get
            Set(ByVal v As String)
                valeur = Left(v & Space(longueur), longueur)
            End Set
        End Property

    End Class

End Namespace
