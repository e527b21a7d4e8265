''' <summary>
''' Editor-Seite "Panels": eine Zeile je Panel aus StatusPanel.csv, auch fuer
''' Panels auf unbekannten Tabs oder ausserhalb des Rasters, die die Vorschau
''' nicht zeigt. Zeilenumbrueche im Text stehen wie in der CSV als \n, die
''' Zusatz-ISSIs durch Leerzeichen getrennt.
''' </summary>
Public Class ucPanelsEditor
    Inherits ucTabellenEditor(Of SpPanel)

    Public Sub New()
        MyBase.New("ISSI;Text;Tab;Zeile;Spalte;Link;Schriftgr. Name %;Schriftgr. Status %;FarbeText;FarbeHintergrund;Optionen;Zusatz-ISSIs")
    End Sub

    Protected Overrides Function Liste() As List(Of SpPanel)
        Return _model.Panels
    End Function

    Protected Overrides Function Werte(p As SpPanel) As String()
        Return {p.ISSI, p.Text.Replace(vbCrLf, "\n").Replace(vbLf, "\n"), p.Tab, p.Zeile.ToString(), p.Spalte.ToString(),
                p.Link, p.FontScaleText.ToString(), p.FontScaleStatus.ToString(),
                HtmlColor.ToHex(p.ForeColor), HtmlColor.ToHex(p.BackColor), p.Optionen, String.Join(" ", p.ZusatzIssis)}
    End Function

    Protected Overrides Function Uebernehmen(werte As String(), p As SpPanel) As Boolean
        p.ISSI = werte(0).Trim()
        p.Text = werte(1).Replace("\n", vbCrLf)
        p.Tab = werte(2).Trim()
        p.Zeile = CInt(Val(werte(3)))
        p.Spalte = CInt(Val(werte(4)))
        p.Link = werte(5).Trim()
        p.FontScaleText = Schriftgroesse(werte(6))
        p.FontScaleStatus = Schriftgroesse(werte(7))
        p.ForeColor = HtmlColor.Parse(werte(8))
        p.BackColor = HtmlColor.Parse(werte(9))
        p.Optionen = werte(10).Trim()
        p.ZusatzIssis = werte(11).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        Return True
    End Function

    ' The same bounds as CsvIO.LoadPanels: below 10, an empty cell too, means 100; above 800 is capped.
    Private Shared Function Schriftgroesse(wert As String) As Integer
        Dim v = CInt(Val(wert))
        Return If(v < 10, 100, Math.Min(800, v))
    End Function

End Class
