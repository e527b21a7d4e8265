''' <summary>
''' Describes one panel placed on a tab at a row and column, with ISSIs, a link, font scales,
''' optional colors and a compact options string. The options string encodes alignment (AL/AR),
''' column span (S2–S6) and row span (Z2–Z4). ColSpan, RowSpan and Ausrichtung parse it, and
''' SetzeOptionen rebuilds it from editor values. Clone gives an independent copy, and Key
''' identifies the panel by its cell.
''' </summary>
Public Class SpPanel

    Public Property ISSI As String = ""
    Public Property Text As String = ""
    Public Property Tab As String = ""
    Public Property Zeile As Integer
    Public Property Spalte As Integer
    Public Property Link As String = ""
    Public Property FontScaleText As Integer = 100
    Public Property FontScaleStatus As Integer = 100
    Public Property ForeColor As Color?
    Public Property BackColor As Color?
    Public Property Optionen As String = ""
    ''' <summary>
    ''' Each instance starts with its own empty list.
    ''' </summary>
    Public Property ZusatzIssis As New List(Of String)

    ''' <summary>
    ''' Max. Anzahl Zusatz-ISSIs.
    ''' </summary>
    Public Const MaxZusatzIssis As Integer = 25

    Public Function Clone() As SpPanel
        ' The extra-ISSI list is copied into a new list, so adding to or removing from the clone's
        ' list leaves the original's list untouched.
        Return New SpPanel With {
            .ISSI = Me.ISSI,
            .Text = Me.Text,
            .Tab = Me.Tab,
            .Zeile = Me.Zeile,
            .Spalte = Me.Spalte,
            .Link = Me.Link,
            .FontScaleText = Me.FontScaleText,
            .FontScaleStatus = Me.FontScaleStatus,
            .ForeColor = Me.ForeColor,
            .BackColor = Me.BackColor,
            .Optionen = Me.Optionen,
            .ZusatzIssis = New List(Of String)(Me.ZusatzIssis)
        }
    End Function

    ''' <summary>
    ''' Primär-ISSI gefolgt von der Zusatz-ISSI-Liste.
    ''' Primär wird nur aufgezählt, wenn belegt.
    ''' </summary>
    Public Function AlleIssis() As IEnumerable(Of String)
        Dim ergebnis As New List(Of String)()
        ' An empty or Nothing primary ISSI is skipped, but extra entries are added as they stand,
        ' even empty ones.
        If Not String.IsNullOrEmpty(Me.ISSI) Then ergebnis.Add(Me.ISSI)
        ergebnis.AddRange(Me.ZusatzIssis)
        Return ergebnis
    End Function

    '###########################################################################
    '#                           OPTIONEN-PARSER                               #
    '###########################################################################

    ''' <summary>
    ''' Breite des Bereichs im Tab-Raster ("Sx"): 1..6, Standard 1.
    ''' </summary>
    Public Function ColSpan() As Integer
        Dim s As Integer = 1
        ' This is a substring test and later digits overwrite earlier ones, so the highest match
        ' wins: "S2S4" gives 4, and "S1" or "S7" leave 1.
        For n As Integer = 2 To 6
            If Me.Optionen.Contains("S" & n.ToString) Then s = n
        Next
        Return s
    End Function

    ''' <summary>
    ''' Höhe des Bereichs ("Zx"): 1..4, Standard 1.
    ''' </summary>
    Public Function RowSpan() As Integer
        Dim z As Integer = 1
        ' This uses the same scheme as ColSpan: the largest Z2 to Z4 found wins, so "ALZ3" gives
        ' 3.
        For n As Integer = 2 To 4
            If Me.Optionen.Contains("Z" & n.ToString) Then z = n
        Next
        Return z
    End Function

    ''' <summary>Ausrichtung: "L"/"C"/"R", Standard zentriert ("C").</summary>
    Public Function Ausrichtung() As String
        Dim a As String = "C"
        If Me.Optionen.Contains("AL") Then a = "L"
        ' This is checked after AL, so an options string holding both yields "R".
        If Me.Optionen.Contains("AR") Then a = "R"
        Return a
    End Function

    ''' <summary>
    ''' Überträgt die Editor-Werte zurück in die Optionen-Zeichenfolge.
    ''' </summary>
    Public Sub SetzeOptionen(ausrichtung As String, colSpan As Integer, rowSpan As Integer)
        Dim sb As New System.Text.StringBuilder()
        ' Centered alignment writes nothing, since Ausrichtung falls back to "C".
        If ausrichtung = "L" Then sb.Append("AL")
        If ausrichtung = "R" Then sb.Append("AR")
        ' Spans of 1 or out of range are omitted. For example, ("R", 3, 1) gives "ARS3", which
        ' ColSpan reads back as 3 and RowSpan as 1.
        If colSpan >= 2 AndAlso colSpan <= 6 Then sb.Append("S").Append(colSpan)
        If rowSpan >= 2 AndAlso rowSpan <= 4 Then sb.Append("Z").Append(rowSpan)
        ' This replaces the whole string, so any other text previously in Optionen is dropped.
        Me.Optionen = sb.ToString()
    End Sub

    '###########################################################################
    '#                              SCHLÜSSEL                                   #
    '###########################################################################

    ''' <summary>
    ''' Eindeutiger Schlüssel aus Tab, Zeile und Spalte.
    ''' </summary>
    Public Function Key() As String
        ' Tab "2", row 3 and column 1 give "2#3#1", so two panels on the same cell of the same tab
        ' produce equal keys.
        Return String.Format("{0}#{1}#{2}", Me.Tab, Me.Zeile, Me.Spalte)
    End Function

End Class
