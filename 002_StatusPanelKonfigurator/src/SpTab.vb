Public Class SpTab

    Public Property Nummer As String = ""
    Public Property Spalten As Integer = 5
    Public Property Zeilen As Integer = 8
    Public Property Name As String = ""
    Public Property BackColor As Color?

    ''' <summary>
    ''' Buchstabe der Bildschirmposition: erstes Zeichen des Namens (klein).
    ''' Ohne Name → "u".
    ''' </summary>
    Public Function Position() As Char
        ' A missing or empty name falls back to 'u'; otherwise the first character is lowercased
        ' invariantly, e.g. "Links" gives 'l'.
        If Me.Name Is Nothing OrElse Me.Name.Length = 0 Then Return "u"c
        Return Char.ToLowerInvariant(Me.Name.Chars(0))
    End Function

End Class
