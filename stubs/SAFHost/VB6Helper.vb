' Stand-in for the SAF host's VB6 helpers (Mellaria.SAF.VB6Helper): VB6's Format, parameter lists
' and twips (15 a pixel at 96 DPI).
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.VB6Helper

    Public Class VB6Helper

        ''' <summary>
        ''' Fixed at 15, the value at 96 DPI. VB6's own twip conversions follow the screen's actual
        ''' DPI, so on other settings these results differ from VB6.
        ''' </summary>
        Private Const TwipsPerPixel As Integer = 15

        Public Shared Function CreateParams() As ISAFParams
            Return New SAFParams()
        End Function

        Public Shared Function VB6TwipsToPixelsX(ByVal Twips As Integer) As Integer
            Return Twips \ TwipsPerPixel
        End Function

        Public Shared Function VB6TwipsToPixelsY(ByVal Twips As Integer) As Integer
            Return Twips \ TwipsPerPixel
        End Function

        Public Shared Function VB6PixelsToTwipsX(ByVal Pixels As Integer) As Integer
            Return Pixels * TwipsPerPixel
        End Function

        Public Shared Function VB6PixelsToTwipsY(ByVal Pixels As Integer) As Integer
            Return Pixels * TwipsPerPixel
        End Function

        ''' <summary>
        ''' VB6's Format: numbers take .NET's patterns and VB's named formats; a date pattern is read
        ''' as VB6 reads it, where m and mm are the month unless they follow an hour (then minutes),
        ''' n and nn are minutes, and letters are not case-sensitive.
        ''' </summary>
        Public Shared Function Vb6Format(ByVal Value As Object, ByVal Format As String) As String
            If IsNothing(Value) OrElse IsDBNull(Value) Then Return ""
            If TypeOf Value Is Date AndAlso Format.IndexOf(" date", StringComparison.OrdinalIgnoreCase) < 0 _
                AndAlso Format.IndexOf(" time", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return CDate(Value).ToString(DatePattern(Format))
            End If
            Return Strings.Format(Value, Format)
        End Function

        Private Shared Function DatePattern(ByVal Format As String) As String
            Dim result As New Text.StringBuilder()
            Dim afterHour As Boolean
            Dim i As Integer = 0
            Do While i < Format.Length
                Dim c As Char = Char.ToLowerInvariant(Format(i))
                Dim n As Integer = 1
                Do While i + n < Format.Length AndAlso Char.ToLowerInvariant(Format(i + n)) = c
                    n += 1
                Loop
                Dim token As String = Nothing
                Select Case c
                    ' A single y becomes a two-digit year here, whereas VB6's Format gives the day
                    ' of the year for y.
                    Case "y"c : token = If(n >= 3, "yyyy", "yy")
                    Case "d"c : token = New String("d"c, Math.Min(n, 4))
                    Case "h"c : token = If(n >= 2, "HH", "H")
                    Case "n"c : token = If(n >= 2, "mm", "m")
                    Case "s"c : token = If(n >= 2, "ss", "s")
                    Case "m"c
                        If afterHour AndAlso n <= 2 Then
                            token = If(n = 2, "mm", "m")
                        Else
                            token = New String("M"c, Math.Min(n, 4))
                        End If
                End Select
                If token Is Nothing Then
                    For k As Integer = 0 To n - 1
                        Dim ch As Char = Format(i + k)
                        result.Append(If(Char.IsLetter(ch) OrElse ch = "\"c, "\" & ch, ch.ToString()))
                    Next
                Else
                    result.Append(token)
                    afterHour = (c = "h"c)
                End If
                i += n
            Loop
            Return result.ToString()
        End Function

    End Class

End Namespace
