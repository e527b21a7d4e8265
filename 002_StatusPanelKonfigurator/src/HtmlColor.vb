Imports System.Drawing

''' <summary>
''' Konvertierung zwischen #AARRGGBB bzw. #RRGGBB (HTML) und System.Drawing.Color.
''' </summary>
Public Module HtmlColor
    Public Function Parse(value As String) As Color?
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim s = value.Trim()
        If s.StartsWith("#") Then s = s.Substring(1)
        If s.Length = 6 Then s = "FF" & s
        If s.Length <> 8 Then Return Nothing
        Dim n As Integer
        ' Eight hex digits fill all 32 bits; "FF336699" parses as a negative Integer, which
        ' FromArgb reads as alpha 255.
        If Integer.TryParse(s, Globalization.NumberStyles.HexNumber,
                            Globalization.CultureInfo.InvariantCulture, n) Then
            Return Color.FromArgb(n)
        End If
        Return Nothing
    End Function

    Public Function ToHex(value As Color?) As String
        If Not value.HasValue Then Return ""
        Dim c = value.Value
        ' Opaque colours are written as #RRGGBB; any other alpha is kept, so "#80336699" stays.
        Return "#" & If(c.A = 255, "", c.A.ToString("X2")) & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
    End Function

    Public Function Effective(value As Color?, fallback As Color) As Color
        Return If(value.HasValue, value.Value, fallback)
    End Function
End Module
