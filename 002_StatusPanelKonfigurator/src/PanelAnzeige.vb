''' <summary>
''' Holds what one panel shows: its kind, its caption, a status abbreviation with colors, field
''' colors and a siren status. All colors default to black on light gray.
''' </summary>
Public Class PanelAnzeige

    Public Property Art As PanelArt

    Public Property Beschriftung As String = ""

    ' Status
    Public Property StatusKuerzel As String = ""
    Public Property StatusBack As Color = Color.LightGray
    Public Property StatusFore As Color = Color.Black

    ' Feld
    Public Property FeldBack As Color = Color.LightGray
    Public Property FeldFore As Color = Color.Black

    ' Sirene
    ''' <summary>Nur Sirene: Sirenenstatus.</summary>
    Public Property SirenenStatus As String = ""

End Class
