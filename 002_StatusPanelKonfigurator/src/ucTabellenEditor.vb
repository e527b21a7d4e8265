''' <summary>
''' Gemeinsame Grundlage der Tabellenseiten Tabs, Panels und StatusTexte:
''' eine Tabellenzeile je Eintrag einer Liste des Modells. Neue Eintraege
''' entstehen in der leeren letzten Zeile, markierte Zeilen loescht "Entf".
''' Farben stehen wie in der CSV als #RRGGBB bzw. #AARRGGBB in der Zelle, leer = keine.
''' </summary>
Partial Public MustInherit Class ucTabellenEditor(Of T As {Class, New})
    Implements IEditor

    Protected _model As KonfigModell

    ''' <param name="spalten">Spaltentitel, mit ';' getrennt wie eine CSV-Kopfzeile.</param>
    Protected Sub New(spalten As String)
        BuildUi(spalten)
    End Sub

    Private Sub BuildUi(spalten As String)
        Me.Dock = DockStyle.Fill
        grid = New DataGridView With {.Dock = DockStyle.Fill}
        For Each titel In spalten.TrimStart("#"c).Split(";"c)
            grid.Columns.Add(titel, titel)
        Next
        ' Set only once the columns exist; Mono's grid fails on columns added after it.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        Me.Controls.Add(grid)
    End Sub

    ''' <summary>Die Liste des Modells, die diese Seite bearbeitet.</summary>
    Protected MustOverride Function Liste() As List(Of T)

    ''' <summary>Zellinhalte eines Eintrags in Spaltenreihenfolge.</summary>
    Protected MustOverride Function Werte(eintrag As T) As String()

    ''' <summary>Schreibt die Zellinhalte in den Eintrag. False = die Zeile wird nicht
    ''' uebernommen.</summary>
    Protected MustOverride Function Uebernehmen(werte As String(), eintrag As T) As Boolean

    Public Sub SetModel(model As KonfigModell) Implements IEditor.SetModel
        _model = model
    End Sub

    Public Sub RefreshFromModel() Implements IEditor.RefreshFromModel
        grid.Rows.Clear()
        If _model Is Nothing Then Return
        For Each eintrag In Liste()
            grid.Rows(grid.Rows.Add(Werte(eintrag))).Tag = eintrag
        Next
    End Sub

    Public Sub ApplyToModel() Implements IEditor.ApplyToModel
        If _model Is Nothing Then Return
        grid.EndEdit()
        Dim neu As New List(Of T)
        For Each zeile As DataGridViewRow In grid.Rows
            If zeile.IsNewRow Then Continue For
            ' An existing entry is updated in place, so the other pages keep their references
            ' to it; a row added here gets a new entry.
            Dim eintrag As T = If(TryCast(zeile.Tag, T), New T())
            Dim werte = zeile.Cells.Cast(Of DataGridViewCell)().Select(Function(c) If(c.Value, "").ToString()).ToArray()
            If Uebernehmen(werte, eintrag) Then neu.Add(eintrag)
        Next
        ' The model's list object stays the same; deleted rows drop out of it.
        Dim ziel = Liste()
        ziel.Clear()
        ziel.AddRange(neu)
    End Sub

End Class
