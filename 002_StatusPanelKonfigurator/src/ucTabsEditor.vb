''' <summary>
''' Editor-Seite "Tabs": eine Zeile je Tab aus StatusPanelTabs.csv. Nur hier
''' laesst sich der Schnellauswahl-Tab "0" bearbeiten; der erste Buchstabe
''' seines Namens (u/r/h/v) legt fest, wo der Bereich erscheint.
''' </summary>
Public Class ucTabsEditor
    Inherits ucTabellenEditor(Of SpTab)

    Public Sub New()
        MyBase.New(CsvIO.HEADER_TABS)
    End Sub

    Protected Overrides Function Liste() As List(Of SpTab)
        Return _model.Tabs
    End Function

    Protected Overrides Function Werte(t As SpTab) As String()
        Return {t.Nummer, t.Spalten.ToString(), t.Zeilen.ToString(), t.Name, HtmlColor.ToHex(t.BackColor)}
    End Function

    Protected Overrides Function Uebernehmen(werte As String(), t As SpTab) As Boolean
        If werte(0).Trim() = "" Then Return False
        t.Nummer = werte(0).Trim()
        ' The same bounds as CsvIO.LoadTabs; the designer's NumericUpDowns take nothing else.
        t.Spalten = Math.Max(1, Math.Min(25, CInt(Val(werte(1)))))
        t.Zeilen = Math.Max(1, Math.Min(30, CInt(Val(werte(2)))))
        t.Name = werte(3).Trim()
        t.BackColor = HtmlColor.Parse(werte(4))
        Return True
    End Function

End Class
