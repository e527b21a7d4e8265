' Modal picker that gathers ISSI entries from three maps of a KonfigModell into one list and shows
' them in a ListView filtered live by a search box. The constructor collects entries before
' BuildUi, sets the preselection only once the controls exist, then filters. Double-click or OK
' stores the selected row's ISSI in AusgewaehlteIssi and closes with OK. "Ohne ISSI" closes with
' OK and an empty ISSI. Cancel or Escape closes without touching the property.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing

Public Class dlgIssiPicker
    Inherits Form

    ''' <summary>
    ''' One list row; Typ records which map the entry came from and is shown but never searched.
    ''' </summary>
    Private Class Eintrag
        Public Property Issi As String = ""
        Public Property Name As String = ""
        Public Property Zusatz As String = ""
        Public Property Typ As String = ""
    End Class

    ''' <summary>
    ''' The unfiltered source for Filtern, so clearing the search brings back every entry.
    ''' </summary>
    Private ReadOnly _alle As New List(Of Eintrag)
    Private txtSuche As TextBox
    Private lvw As ListView

    Public Property AusgewaehlteIssi As String = ""

    Public Sub New(model As KonfigModell, vorauswahl As String)
        SammleEintraege(model)
        BuildUi()
        AppIcon.Apply(Me)
        txtSuche.Text = If(vorauswahl, "")
        ' Needed because assigning an empty preselection to an already empty TextBox raises no
        ' TextChanged, which would leave the list unfilled.
        Filtern()
    End Sub

    ''' <summary>
    ''' Entries are appended in map order without deduplication, so an ISSI found in several maps
    ''' gets one row per map.
    ''' </summary>
    Private Sub SammleEintraege(model As KonfigModell)
        For Each kvp In model.IssiMap
            _alle.Add(New Eintrag() With {
                .Issi = kvp.Value.Issi,
                .Name = kvp.Value.Klartext,
                .Zusatz = kvp.Value.Opta,
                .Typ = "Fahrzeug/Funk"})
        Next
        For Each kvp In model.TmeMap
            _alle.Add(New Eintrag() With {
                .Issi = kvp.Value.Issi,
                .Name = kvp.Value.NameKurz,
                .Zusatz = kvp.Value.NameLang,
                .Typ = "Melder (TME)"})
        Next
        For Each kvp In model.TseMap
            _alle.Add(New Eintrag() With {
                .Issi = kvp.Value.Issi,
                .Name = kvp.Value.Name,
                .Zusatz = kvp.Value.Bemerkung,
                .Typ = "Sirene (TSE)"})
        Next
    End Sub

    Private Sub BuildUi()
        Me.Text = "ISSI auswählen"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(640, 480)
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False

        Dim panelTop As New Panel() With {.Dock = DockStyle.Top, .Height = 36, .Padding = New Padding(8, 6, 8, 6)}
        panelTop.Controls.Add(New Label() With {.Text = "Suche:", .Dock = DockStyle.Left, .Width = 50, .TextAlign = ContentAlignment.MiddleLeft})
        txtSuche = New TextBox() With {.Dock = DockStyle.Fill}
        AddHandler txtSuche.TextChanged, Sub() Filtern()
        panelTop.Controls.Add(txtSuche)
        ' Index 0 makes the Fill text box the last docked control, so it takes the width the
        ' left-docked label leaves.
        panelTop.Controls.SetChildIndex(txtSuche, 0)

        lvw = New ListView() With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
            .MultiSelect = False, .HideSelection = False}
        lvw.Columns.Add("ISSI", 90)
        lvw.Columns.Add("Name", 220)
        lvw.Columns.Add("OPTA / Bemerkung", 200)
        lvw.Columns.Add("Typ", 105)
        AddHandler lvw.DoubleClick, Sub() Uebernehmen()

        Dim panelUnten As New Panel() With {.Dock = DockStyle.Bottom, .Height = 44, .Padding = New Padding(8)}
        Dim btnOk As New Button() With {.Text = "OK", .Dock = DockStyle.Right, .Width = 100}
        AddHandler btnOk.Click, Sub() Uebernehmen()
        Dim btnAbbr As New Button() With {.Text = "Abbrechen", .Dock = DockStyle.Right, .Width = 100,
            .DialogResult = DialogResult.Cancel}
        Dim btnLeer As New Button() With {.Text = "Ohne ISSI", .Dock = DockStyle.Left, .Width = 100}
        AddHandler btnLeer.Click, Sub()
            AusgewaehlteIssi = ""
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End Sub
        panelUnten.Controls.AddRange({btnAbbr, btnOk, btnLeer})

        ' Added first, the ListView keeps index 0 and is docked after both panels, filling the
        ' space between them.
        Me.Controls.Add(lvw)
        Me.Controls.Add(panelUnten)
        Me.Controls.Add(panelTop)
        Me.CancelButton = btnAbbr
    End Sub

    Private Sub Filtern()
        Dim suchbegriff = txtSuche.Text.Trim()
        ' An empty search uses the whole list; otherwise a case-insensitive substring match on
        ' ISSI, Name or Zusatz, e.g. "12" matches ISSI "4712".
        Dim gefiltert = If(suchbegriff = "", _alle,
            _alle.Where(Function(x) x.Issi.IndexOf(suchbegriff, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                    x.Name.IndexOf(suchbegriff, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                    x.Zusatz.IndexOf(suchbegriff, StringComparison.OrdinalIgnoreCase) >= 0))
        lvw.BeginUpdate()
        lvw.Items.Clear()
        ' At most the first 300 matches are listed; later ones appear only after narrowing the
        ' search.
        For Each e In gefiltert.Take(300)
            Dim item As New ListViewItem(e.Issi)
            item.SubItems.Add(e.Name)
            item.SubItems.Add(e.Zusatz)
            item.SubItems.Add(e.Typ)
            ' Uebernehmen reads the ISSI back from Tag.
            item.Tag = e.Issi
            lvw.Items.Add(item)
        Next
        lvw.EndUpdate()
    End Sub

    Private Sub Uebernehmen()
        ' With no row selected, OK and double-click do nothing and the dialog stays open.
        If lvw.SelectedItems.Count = 0 Then Return
        AusgewaehlteIssi = CStr(lvw.SelectedItems(0).Tag)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
