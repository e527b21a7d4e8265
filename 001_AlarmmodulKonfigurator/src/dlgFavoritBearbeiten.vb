' Edits one CoFavorit in place in a modal dialog built entirely in code. The constructor creates
' the controls, applies the shared icon, then copies the favorite's values into them. Colors are
' held in the picker buttons' BackColor, and the checkboxes decide whether that color is written
' back or cleared. Only OnOk writes to the favorite. The delete button sets Deleted and closes
' with OK without writing anything, so callers must check Deleted after an OK result.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class dlgFavoritBearbeiten

    Private ReadOnly _model As KonfigModell
    Private ReadOnly _fav As CoFavorit

    Public ReadOnly Property Favorit As CoFavorit
        Get
            Return _fav
        End Get
    End Property

    Public Property Deleted As Boolean

    ''' <summary>
    ''' BuildUi must run before LadeWerte, because LadeWerte writes into the controls that BuildUi
    ''' creates. istNeu only changes the window title.
    ''' </summary>
    Public Sub New(model As KonfigModell, fav As CoFavorit, istNeu As Boolean)
        _model = model
        _fav = fav

        BuildUi(istNeu)
        AppIcon.Apply(Me)
        LadeWerte()
    End Sub

    Private Sub BuildUi(istNeu As Boolean)
        Me.Text = If(istNeu, "Favorit hinzufügen", "Favorit bearbeiten")
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(420, 360)

        ' y is the running top coordinate. Each row advances it by 28 to 40 pixels, and labels are
        ' shifted down 3 pixels to line up with the input boxes.
        Dim y As Integer = 12

        AddLabel($"Position: Tab {_fav.Tab}  /  Zeile {_fav.Zeile}  /  Spalte {_fav.Spalte}", 12, y, 396)
        y += 28

        AddLabel("Szenario / Token:", 12, y + 3, 110)
        ' DropDown style lets the user type a token that is not in the list, and OnOk reads Text
        ' rather than SelectedItem.
        cmbSzenario = New ComboBox() With {.Left = 130, .Top = y, .Width = 270, .DropDownStyle = ComboBoxStyle.DropDown}
        FuelleSzenarioListe()
        Me.Controls.Add(cmbSzenario)
        y += 30

        AddLabel("Beschriftung:", 12, y + 3, 110)
        txtName = New TextBox() With {.Left = 130, .Top = y, .Width = 270}
        Me.Controls.Add(txtName)
        y += 30

        chkBack = New CheckBox() With {.Left = 130, .Top = y, .Width = 150, .Text = "eigene Hintergrundfarbe"}
        ' The lambda runs only on later check changes, so btnBack is already assigned by the time
        ' it runs.
        AddHandler chkBack.CheckedChanged, Sub() btnBack.Enabled = chkBack.Checked
        Me.Controls.Add(chkBack)
        btnBack = New Button() With {.Left = 290, .Top = y - 2, .Width = 110, .Text = "Farbe..."}
        AddHandler btnBack.Click, Sub() WaehleFarbe(btnBack)
        Me.Controls.Add(btnBack)
        y += 30

        chkFore = New CheckBox() With {.Left = 130, .Top = y, .Width = 150, .Text = "eigene Textfarbe"}
        AddHandler chkFore.CheckedChanged, Sub() btnFore.Enabled = chkFore.Checked
        Me.Controls.Add(chkFore)
        btnFore = New Button() With {.Left = 290, .Top = y - 2, .Width = 110, .Text = "Farbe..."}
        AddHandler btnFore.Click, Sub() WaehleFarbe(btnFore)
        Me.Controls.Add(btnFore)
        y += 34

        AddLabel("Prio-Override:", 12, y + 3, 110)
        cmbPrio = New ComboBox() With {.Left = 130, .Top = y, .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbPrio.Items.Add("(keine)")
        ' Index 0 is "(keine)" and indices 1 to 17 hold the priorities 0 to 16, so priority p sits
        ' at index p+1.
        For i = 0 To 16
            cmbPrio.Items.Add(i.ToString())
        Next
        cmbPrio.SelectedIndex = 0
        Me.Controls.Add(cmbPrio)
        y += 30

        AddLabel("Text-Override:", 12, y + 3, 110)
        txtTextOverride = New TextBox() With {.Left = 130, .Top = y, .Width = 270}
        Me.Controls.Add(txtTextOverride)
        y += 40

        Dim btnLoeschen As New Button() With {.Left = 12, .Top = y, .Width = 100, .Text = "Löschen"}
        ' The favorite is left unchanged here. The caller tells deletion apart from a normal OK
        ' through Deleted.
        AddHandler btnLoeschen.Click, Sub()
                                          Me.Deleted = True
                                          Me.DialogResult = DialogResult.OK
                                          Me.Close()
                                      End Sub
        Me.Controls.Add(btnLoeschen)

        ' The button's DialogResult closes the form only after its Click handlers run, so OnOk has
        ' copied the values back before ShowDialog returns.
        Dim btnOK As New Button() With {.Left = 200, .Top = y, .Width = 100, .Text = "OK", .DialogResult = DialogResult.OK}
        AddHandler btnOK.Click, AddressOf OnOk
        Me.Controls.Add(btnOK)

        Dim btnAbbruch As New Button() With {.Left = 300, .Top = y, .Width = 100, .Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(btnAbbruch)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnAbbruch
    End Sub

    Private Sub AddLabel(text As String, left As Integer, top As Integer, width As Integer)
        Dim l As New Label() With {.Text = text, .Left = left, .Top = top, .Width = width, .AutoSize = False}
        Me.Controls.Add(l)
    End Sub

    Private Sub FuelleSzenarioListe()
        ' The list is filled in this order: scenario IDs, the fixed tokens, one "$T" entry per
        ' tab, then one "$P" entry per siren program.
        For Each sz As CoSzenario In _model.Szenarien
            cmbSzenario.Items.Add(sz.ID)
        Next
        cmbSzenario.Items.Add("$XA")
        cmbSzenario.Items.Add("$XI")
        cmbSzenario.Items.Add("$P")
        For Each t As CoTab In _model.Tabs
            cmbSzenario.Items.Add("$T" & t.Nummer)
        Next
        For Each pr As String In _model.Sirenenprogramme
            cmbSzenario.Items.Add("$P" & pr)
        Next
    End Sub

    Private Sub LadeWerte()
        cmbSzenario.Text = _fav.Szenario
        txtName.Text = _fav.Name

        ' Without a stored color the button keeps its default background, and WaehleFarbe offers
        ' that as the starting color.
        chkBack.Checked = _fav.BackColor.HasValue
        btnBack.Enabled = chkBack.Checked
        If _fav.BackColor.HasValue Then SetButtonColor(btnBack, _fav.BackColor.Value)

        chkFore.Checked = _fav.ForeColor.HasValue
        btnFore.Enabled = chkFore.Checked
        If _fav.ForeColor.HasValue Then SetButtonColor(btnFore, _fav.ForeColor.Value)

        If _fav.PrioOverride.HasValue Then
            ' The item is matched by its string text, so a stored 3 selects the item "3".
            cmbPrio.SelectedItem = _fav.PrioOverride.Value.ToString()
        Else
            cmbPrio.SelectedIndex = 0
        End If

        txtTextOverride.Text = _fav.TextOverride
    End Sub

    Private Sub WaehleFarbe(btn As Button)
        Using dlg As New ColorDialog()
            dlg.FullOpen = True
            dlg.Color = btn.BackColor
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                SetButtonColor(btn, dlg.Color)
            End If
        End Using
    End Sub

    Private Sub SetButtonColor(btn As Button, c As Color)
        btn.BackColor = c
        ' ToHex writes only RGB, so the label drops alpha.
        btn.Text = HtmlColor.ToHex(c)
        ' GetBrightness returns HSL lightness from 0 to 1. Navy (about 0.25) gets white text,
        ' while pure red (exactly 0.5) gets black.
        btn.ForeColor = If(c.GetBrightness() < 0.5, Color.White, Color.Black)
    End Sub

    Private Sub OnOk(sender As Object, e As EventArgs)
        _fav.Szenario = cmbSzenario.Text.Trim()
        _fav.Name = txtName.Text.Trim()
        ' The saved color is the button's current background, which is its default color if
        ' nothing was picked.
        _fav.BackColor = If(chkBack.Checked, CType(btnBack.BackColor, Color?), Nothing)
        _fav.ForeColor = If(chkFore.Checked, CType(btnFore.BackColor, Color?), Nothing)
        ' Both index 0 and -1 clear the override. Otherwise the item text is converted back, so
        ' index 4 gives "3" and then 3.
        If cmbPrio.SelectedIndex <= 0 Then
            _fav.PrioOverride = Nothing
        Else
            _fav.PrioOverride = CInt(cmbPrio.SelectedItem.ToString())
        End If
        _fav.TextOverride = txtTextOverride.Text.Trim()
    End Sub

End Class
