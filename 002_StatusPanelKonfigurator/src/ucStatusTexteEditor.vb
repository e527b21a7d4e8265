''' <summary>
''' Editor-Seite "StatusTexte": eine Zeile je Eintrag aus StatusTexte.csv, mit
''' deren Spalten. FMS-Kuerzel und Farben gelten sofort fuer die Vorschau.
''' </summary>
Public Class ucStatusTexteEditor
    Inherits ucTabellenEditor(Of StatusText)

    Public Sub New()
        MyBase.New(CsvIO.HEADER_STATUSTEXTE)
    End Sub

    Protected Overrides Function Liste() As List(Of StatusText)
        Return _model.StatusTexte
    End Function

    Protected Overrides Function Werte(s As StatusText) As String()
        ' The order follows the CsvIO.HEADER_STATUSTEXTE columns that the constructor uses as grid
        ' titles; Permanent is shown as "1" or "0".
        Return {s.Hex, If(s.Permanent, "1", "0"), s.Klartext, s.FmsKuerzel, s.Antworttext, s.AntwortPID,
                HtmlColor.ToHex(s.BackColor), HtmlColor.ToHex(s.ForeColor), s.SdsText, s.LipAbfrage, s.AudioDatei}
    End Function

    Protected Overrides Function Uebernehmen(werte As String(), s As StatusText) As Boolean
        ' A row without a hex code is dropped, and ApplyToModel then removes its entry from the
        ' list.
        If werte(0).Trim() = "" Then Return False
        ' Trimmed and stored in upper case, so "800a" is kept as "800A".
        s.Hex = werte(0).Trim().ToUpperInvariant()
        ' Only exactly "1" makes the entry permanent; any other text clears the flag.
        s.Permanent = (werte(1).Trim() = "1")
        s.Klartext = werte(2).Trim()
        s.FmsKuerzel = werte(3).Trim()
        s.Antworttext = werte(4).Trim()
        s.AntwortPID = werte(5).Trim()
        ' Background comes from column 6 and text colour from column 7, the same order as in
        ' Werte.
        s.BackColor = HtmlColor.Parse(werte(6))
        s.ForeColor = HtmlColor.Parse(werte(7))
        s.SdsText = werte(8).Trim()
        s.LipAbfrage = werte(9).Trim()
        s.AudioDatei = werte(10).Trim()
        Return True
    End Function

End Class
