Imports System.Drawing

''' <summary>
''' Parsing/Formatierung von HTML-Farbstrings (#RRGGBB oder #AARRGGBB).
''' Format entspricht .NET Color.ToArgb/FromArgb (AARRGGBB).
''' </summary>
Public Module HtmlColor

    ''' <summary>Parst #RRGGBB oder #AARRGGBB. Liefert Nothing bei ungültig.</summary>
    Public Function Parse(value As String) As Color?
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        Dim s = value.Trim()
        If s.StartsWith("#") Then s = s.Substring(1)
        ' Six digits get opaque alpha prepended: "#FF8000" becomes "FFFF8000".
        If s.Length = 6 Then s = "FF" & s
        ' Any other length, such as three-digit shorthand, is rejected.
        If s.Length <> 8 Then Return Nothing

        Dim argb As Integer
        ' HexNumber parses all eight digits into Int32, so alpha ends up in the high byte.
        ' "FFFF8000" becomes -32768.
        If Integer.TryParse(s, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, argb) Then
            Return Color.FromArgb(argb)
        End If
        Return Nothing
    End Function

    ''' <summary>Formatiert als #RRGGBB. Liefert "" bei Nothing.</summary>
    Public Function ToHex(value As Color?) As String
        If value Is Nothing Then Return ""
        Dim c = value.Value
        ' Alpha is dropped, so Parse(ToHex(c)) always yields an opaque colour.
        Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
    End Function

    ''' <summary>Gibt die Farbe zurück oder den Fallback, wenn Nothing.</summary>
    Public Function Effective(value As Color?, fallback As Color) As Color
        Return If(value, fallback)
    End Function

End Module
