Public Class IssiInfo

    ''' <summary>ISSI der TE.</summary>
    Public Property Issi As String = ""

    ''' <summary>Klartext der ISSI.</summary>
    Public Property Klartext As String = ""

    ''' <summary>OPTA.</summary>
    Public Property Opta As String = ""

    ''' <summary>Bemerkung.</summary>
    Public Property Bemerkung As String = ""

    ''' <summary>Status-Code (hex).</summary>
    Public Property StatusHex As String = ""

    ''' <summary>Zeitpunkt des Status.</summary>
    Public Property StatusZeit As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Anzeigename: Teil hinter "$$" allein, sonst Teil hinter "$" mit Klartext in Klammern;
    ''' ohne "$" der Klartext.
    ''' </summary>
    Public Function Anzeigename() As String
        If Bemerkung IsNot Nothing AndAlso Bemerkung.Contains("$") Then
            ' "$$" must be tested before "$", because every "$$" also contains "$". Example:
            ' "Abc$$Xy" gives "Xy".
            Dim pos As Integer = Bemerkung.IndexOf("$$", StringComparison.Ordinal)
            If pos >= 0 Then
                Return Bemerkung.Substring(pos + 2)
            Else
                pos = Bemerkung.IndexOf("$"c)
                ' Splits at the first "$"; "Abc$Xy" with Klartext "K" gives "Xy (K)".
                Return Bemerkung.Substring(pos + 1) & " (" & Klartext & ")"
            End If
        End If
        Return Klartext
    End Function

End Class
