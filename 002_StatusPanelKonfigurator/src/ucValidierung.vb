''' <summary>
''' Editor-Seite "Validierung": listet die Befunde von KonfigModell.Validate,
''' FEHLER rot, WARNUNG orange. Sie bearbeitet nichts.
''' </summary>
Partial Public Class ucValidierung
    Implements IEditor

    ''' <summary>
    ''' Set by SetModel; while it is Nothing, RefreshFromModel leaves the list empty.
    ''' </summary>
    Private _model As KonfigModell

    Public Sub New()
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Dock = DockStyle.Fill
        lvBefunde = New ListView With {
            .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
            .HeaderStyle = ColumnHeaderStyle.None}
        lvBefunde.Columns.Add("Befund", 1200)
        Me.Controls.Add(lvBefunde)
    End Sub

    Public Sub SetModel(model As KonfigModell) Implements IEditor.SetModel
        _model = model
    End Sub

    Public Sub ApplyToModel() Implements IEditor.ApplyToModel
        ' Die Seite zeigt nur an - nichts zu tun.
    End Sub

    Public Sub RefreshFromModel() Implements IEditor.RefreshFromModel
        ' Clearing first removes old findings even when no model is set.
        lvBefunde.Items.Clear()
        If _model Is Nothing Then Return
        ' The findings are computed anew on every refresh, from the model's current state.
        Dim befunde = _model.Validate()
        If befunde.Count = 0 Then
            ' The placeholder line keeps the list's default colour.
            lvBefunde.Items.Add("Keine Befunde - nichts zu melden.")
        End If
        For Each b In befunde
            ' Only the prefix decides the colour: "FEHLER" shows red, every other finding dark
            ' orange.
            lvBefunde.Items.Add(New ListViewItem(b) With {
                .ForeColor = If(b.StartsWith("FEHLER"), Color.Red, Color.DarkOrange)})
        Next
    End Sub

End Class
