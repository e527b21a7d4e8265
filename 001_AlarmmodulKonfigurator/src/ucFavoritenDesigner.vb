''' <summary>
''' Designer-Maske fuer die Favoriten.
''' Oberer Bereich: Tab-Seiten gemaess den Tabs des Modells.
''' Je Tab ein Raster Zeilen x Spalten; jede Zelle ist ein Button.
''' Leere Zelle anklicken legt einen Favoriten an; belegte Zelle oeffnet
''' ihn zur Bearbeitung. Favoriten lassen sich innerhalb eines Tabs per
''' Drag &amp; Drop von einer Zelle auf eine andere verschieben/tauschen.
''' Die Eigenschaften der ausgewaehlten Tab-Seite werden links bearbeitet.
''' </summary>
Partial Public Class ucFavoritenDesigner
    Implements IEditor

    ''' <summary>
    ''' Model that the designer reads and edits in place. SetModel stores it, and BuildTabs does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private _model As KonfigModell
    ''' <summary>
    ''' Position of an occupied cell pressed with the left button. A drag can only start while this
    ''' is set. It is cleared on every new press, on mouse up and when the drag begins.
    ''' </summary>
    Private _dragQuelle As PosTag
    ''' <summary>
    ''' Press location in the button's client coordinates, compared in Zelle_MouseMove against the
    ''' system drag size.
    ''' </summary>
    Private _dragStart As Point

    ''' <summary>
    ''' The fonts are created once and shared by every favourite button, so rebuilding the grid
    ''' creates no new fonts per cell.
    ''' </summary>
    Private ReadOnly _favFont As New Font("Arial", 18, FontStyle.Bold)
    Private ReadOnly _favFontSpezial As New Font("Arial", 18, FontStyle.Bold Or FontStyle.Italic)

    ''' <summary>
    ''' Only builds the controls. The grid appears once SetModel and then RefreshFromModel have been
    ''' called.
    ''' </summary>
    Public Sub New()
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Dock = DockStyle.Fill

        tcTabs = New TabControl With {.Dock = DockStyle.Fill}
        ' Every change of the selected page reloads the property panel on the left, including
        ' changes caused while BuildTabs clears and refills the pages.
        AddHandler tcTabs.SelectedIndexChanged, Sub() LadeTabEigenschaften()

        Dim seiten As Panel = BuildSeitenpanel()

        ' The order of adding matters for docking: the control added last is docked first. The
        ' left panel therefore takes its 210 pixels and the TabControl fills the rest.
        Me.Controls.Add(tcTabs)
        Me.Controls.Add(seiten)
    End Sub

    Private Function BuildSeitenpanel() As Panel
        Dim pnl As New Panel With {
            .Dock = DockStyle.Left, .Width = 210, .Padding = New Padding(8)}
        ' Running top coordinate. Each row advances it by a fixed step, so the controls stack
        ' without a layout container.
        Dim y As Integer = 8

        Dim btnNew As New Button With {.Left = 8, .Top = y, .Width = 90, .Text = "Tab +"}
        AddHandler btnNew.Click, AddressOf TabHinzufuegen
        Dim btnDel As New Button With {.Left = 104, .Top = y, .Width = 90, .Text = "Tab -"}
        AddHandler btnDel.Click, AddressOf TabEntfernen
        pnl.Controls.AddRange(New Control() {btnNew, btnDel})
        y += 40

        pnl.Controls.Add(New Label With {.Text = "Tab-Eigenschaften", .Left = 8, .Top = y,
                                         .Width = 190, .Font = New Font(Me.Font, FontStyle.Bold)})
        y += 24

        pnl.Controls.Add(New Label With {.Text = "Nummer/ID:", .Left = 8, .Top = y + 3, .Width = 70})
        lblNummer = New Label With {.Left = 80, .Top = y + 3, .Width = 110,
                                    .Font = New Font(Me.Font, FontStyle.Bold)}
        pnl.Controls.Add(lblNummer)
        y += 28

        pnl.Controls.Add(New Label With {.Text = "Name:", .Left = 8, .Top = y + 3, .Width = 70})
        txtTabName = New TextBox With {.Left = 80, .Top = y, .Width = 118}
        pnl.Controls.Add(txtTabName)
        y += 30

        pnl.Controls.Add(New Label With {.Text = "Spalten:", .Left = 8, .Top = y + 3, .Width = 70})
        ' The range 1 to 10 matches the clamp in LadeTabEigenschaften, because assigning a Value
        ' outside Minimum..Maximum throws.
        numSpalten = New NumericUpDown With {.Left = 80, .Top = y, .Width = 60,
                                             .Minimum = 1, .Maximum = 10}
        pnl.Controls.Add(numSpalten)
        y += 30

        pnl.Controls.Add(New Label With {.Text = "Zeilen:", .Left = 8, .Top = y + 3, .Width = 70})
        numZeilen = New NumericUpDown With {.Left = 80, .Top = y, .Width = 60,
                                            .Minimum = 1, .Maximum = 10}
        pnl.Controls.Add(numZeilen)
        y += 30

        chkTabBack = New CheckBox With {.Left = 8, .Top = y, .Width = 130,
                                        .Text = "eigene Farbe"}
        ' The colour button is usable only while the box is ticked, and
        ' TabEigenschaftenUebernehmen stores a colour only in that case.
        AddHandler chkTabBack.CheckedChanged, Sub() btnTabBack.Enabled = chkTabBack.Checked
        pnl.Controls.Add(chkTabBack)
        btnTabBack = New Button With {.Left = 138, .Top = y - 2, .Width = 60, .Text = "..."}
        ' The chosen colour is held only in the button's BackColor until the tab properties are
        ' applied.
        AddHandler btnTabBack.Click, Sub()
                                         Using dlg As New ColorDialog()
                                             dlg.Color = btnTabBack.BackColor
                                             If dlg.ShowDialog(Me) = DialogResult.OK Then
                                                 btnTabBack.BackColor = dlg.Color
                                             End If
                                         End Using
                                     End Sub
        pnl.Controls.Add(btnTabBack)
        y += 34

        Dim btnOk As New Button With {.Left = 8, .Top = y, .Width = 190,
                                      .Text = "Tab-Änderungen übernehmen"}
        AddHandler btnOk.Click, AddressOf TabEigenschaftenUebernehmen
        pnl.Controls.Add(btnOk)
        y += 36

        pnl.Controls.Add(New Label With {
            .Left = 8, .Top = y, .Width = 195, .Height = 90,
            .ForeColor = Color.DimGray,
            .Text = "Zelle anklicken = Button anlegen/bearbeiten." & vbCrLf &
                    "Button ziehen = innerhalb des Tabs verschieben/tauschen."})
        Return pnl
    End Function

    Public Sub SetModel(model As KonfigModell) Implements IEditor.SetModel
        ' Only stores the reference; the display is built in RefreshFromModel.
        _model = model
    End Sub

    Public Sub ApplyToModel() Implements IEditor.ApplyToModel
        ' Alle betroffenen Eigenschaften laufen direkt in CoFavorit bzw.
        ' CoTab; hinzugefuegte Favoriten liegen bereits im Model.
        ' Nichts zu tun.
    End Sub

    Public Sub RefreshFromModel() Implements IEditor.RefreshFromModel
        ' Rebuilds every page and keeps the selected tab wherever its number still exists.
        BuildTabs()
    End Sub

    ' ---- Tab-Raster ----

    Private Sub BuildTabs()
        If _model Is Nothing Then Exit Sub
        ' The tab number is remembered instead of the index, because adding or removing tabs
        ' shifts the indices.
        Dim merkeNummer As String = AktuelleTabNummer()
        tcTabs.SuspendLayout()
        ' Focus leaves the cell first: Mono fails when Clear removes the focused control.
        tcTabs.Focus()
        ' Clear only removes the pages; disposing them frees their grids and buttons.
        Dim alteSeiten As TabPage() = tcTabs.TabPages.Cast(Of TabPage)().ToArray()
        tcTabs.TabPages.Clear()
        For Each seite As TabPage In alteSeiten : seite.Dispose() : Next
        For Each tab As CoTab In _model.Tabs
            ' The same colour is passed to the grid, so the padding around the cells matches the
            ' page.
            Dim tabBack As Color = HtmlColor.Effective(tab.BackColor, SystemColors.Control)
            Dim page As New TabPage With {
                .Text = String.Format("{0} [{1}]", tab.Name, tab.Nummer),
                .Tag = tab, .BackColor = tabBack}
            page.Controls.Add(BuildRaster(tab, tabBack))
            tcTabs.TabPages.Add(page)
        Next
        tcTabs.ResumeLayout()
        ' Restores the earlier selection by number, ignoring case. If nothing matches, the
        ' selection the TabControl chose after refilling stands.
        For i As Integer = 0 To tcTabs.TabPages.Count - 1
            Dim t As CoTab = TryCast(tcTabs.TabPages(i).Tag, CoTab)
            If t IsNot Nothing AndAlso String.Equals(t.Nummer, merkeNummer, StringComparison.OrdinalIgnoreCase) Then
                tcTabs.SelectedIndex = i
                Exit For
            End If
        Next
        ' Called explicitly because the selected index may not change here. The panel must still
        ' show the values of the rebuilt tab.
        LadeTabEigenschaften()
    End Sub

    Private Function BuildRaster(tab As CoTab, tabBack As Color) As TableLayoutPanel
        Dim grid As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = tab.Spalten,
            .RowCount = tab.Zeilen, .Padding = New Padding(4),
            .BackColor = tabBack}
        For s As Integer = 0 To tab.Spalten - 1
            ' Equal percentages split the page evenly; with 3 columns each column gets 33.33
            ' percent.
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / tab.Spalten))
        Next
        For z As Integer = 0 To tab.Zeilen - 1
            grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / tab.Zeilen))
        Next
        ' Rows and columns are 1-based in the model but 0-based in the TableLayoutPanel, hence s -
        ' 1 and z - 1. With 6 rows and 3 columns this creates 18 buttons.
        For z As Integer = 1 To tab.Zeilen
            For s As Integer = 1 To tab.Spalten
                grid.Controls.Add(BuildZelle(tab, z, s), s - 1, z - 1)
            Next
        Next
        Return grid
    End Function

    Private Function BuildZelle(tab As CoTab, zeile As Integer, spalte As Integer) As Button
        ' PosTag carries the tab number, row and column. The click and drag handlers read the
        ' position from it, not from the layout. AllowDrop makes every cell, empty or not, a drop
        ' target.
        Dim btn As New Button With {
            .Dock = DockStyle.Fill, .Margin = New Padding(2),
            .Tag = New PosTag(tab.Nummer, zeile, spalte),
            .AutoEllipsis = True, .AllowDrop = True, .UseVisualStyleBackColor = False}

        Dim fav As CoFavorit = _model.FavAt(tab.Nummer, zeile, spalte)
        If fav Is Nothing Then
            ' leere Zelle
            btn.Text = ""
            btn.BackColor = Color.WhiteSmoke
            btn.ForeColor = Color.Silver
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderColor = Color.Gainsboro
        Else
            Dim txt As String = ""
            Dim clrHg As Color
            Dim clrTx As Color
            ' The model resolves the text and both colours into the three variables passed in. txt
            ' starts empty.
            _model.ResolveDarstellung(fav, txt, clrHg, clrTx)
            btn.Text = txt
            btn.BackColor = clrHg
            btn.ForeColor = clrTx
            btn.FlatStyle = FlatStyle.Standard
            btn.Font = _favFont
            ' Favoriten fuer Spezial-Szenarien optisch hervorheben
            ' (kursiv + Rand), damit diese Eigenschaft erkennbar ist.
            If fav.IstSpezial() Then
                btn.Font = _favFontSpezial
                btn.FlatStyle = FlatStyle.Flat
                btn.FlatAppearance.BorderColor = Color.RoyalBlue
                btn.FlatAppearance.BorderSize = 2
            End If
        End If

        ' Handlers are attached per button. When BuildTabs disposes the old pages, these buttons
        ' are disposed with them.
        AddHandler btn.Click, AddressOf Zelle_Click
        AddHandler btn.MouseDown, AddressOf Zelle_MouseDown
        AddHandler btn.MouseMove, AddressOf Zelle_MouseMove
        AddHandler btn.MouseUp, AddressOf Zelle_MouseUp
        AddHandler btn.DragEnter, AddressOf Zelle_DragEnter
        AddHandler btn.DragDrop, AddressOf Zelle_DragDrop
        Return btn
    End Function

    ' ---- Klick: Favorit anlegen/bearbeiten ----

    Private Sub Zelle_Click(sender As Object, e As EventArgs)
        Dim pos As PosTag = CType(DirectCast(sender, Button).Tag, PosTag)
        Dim vorhanden As CoFavorit = _model.FavAt(pos.Tab, pos.Zeile, pos.Spalte)
        Dim istNeu As Boolean = (vorhanden Is Nothing)
        ' An existing favourite is edited as a clone, so a cancelled dialog leaves the model
        ' untouched. Changes reach the original only through KopiereWerte.
        Dim arbeit As CoFavorit
        If istNeu Then
            arbeit = New CoFavorit()
            arbeit.Tab = pos.Tab
            arbeit.Zeile = pos.Zeile
            arbeit.Spalte = pos.Spalte
        Else
            arbeit = vorhanden.Clone()
        End If

        Using dlg As New dlgFavoritBearbeiten(_model, arbeit, istNeu)
            ' Anything but OK returns before BuildTabs, so the grid stays as it was.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            If dlg.Deleted Then
                ' A new favourite was never added, so deleting it needs no model change.
                If Not istNeu Then _model.Favoriten.Remove(vorhanden)
            ElseIf String.IsNullOrEmpty(arbeit.Szenario) AndAlso
                   String.IsNullOrEmpty(arbeit.Name) Then
                ' leere Zelle (kein Szenario, kein Name)
                If Not istNeu Then _model.Favoriten.Remove(vorhanden)
            ElseIf istNeu Then
                ' A new favourite enters the model only here, after the dialog confirmed it with a
                ' scenario or a name.
                _model.Favoriten.Add(arbeit)
            Else
                ' Tab, row and column are not copied, so the favourite keeps its cell.
                KopiereWerte(arbeit, vorhanden)
            End If
        End Using
        ' Rebuilds after every confirmed outcome so the cell shows its new state.
        BuildTabs()
    End Sub

    ' ---- Drag & Drop zum Verschieben/Tauschen innerhalb eines Tabs ----

    Private Sub Zelle_MouseDown(sender As Object, e As MouseEventArgs)
        ' Reset on every press, so a source left from an earlier press cannot start a drag.
        _dragQuelle = Nothing
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim pos As PosTag = CType(DirectCast(sender, Button).Tag, PosTag)
        ' Empty cells cannot be dragged. Pressing one leaves _dragQuelle as Nothing, and the press
        ' stays an ordinary click.
        If _model.FavAt(pos.Tab, pos.Zeile, pos.Spalte) Is Nothing Then Exit Sub
        _dragQuelle = pos
        _dragStart = e.Location
    End Sub

    Private Sub Zelle_MouseMove(sender As Object, e As MouseEventArgs)
        If _dragQuelle Is Nothing Then Exit Sub
        ' Bitmask test, so the left button only has to be among the pressed buttons.
        If (e.Button And MouseButtons.Left) = 0 Then Exit Sub
        ' The drag starts only when the pointer leaves the drag rectangle on either axis. With a
        ' drag size of 4 by 4, moving 3 right and 2 down stays a click, while moving 4 right
        ' starts the drag.
        If Math.Abs(e.X - _dragStart.X) < SystemInformation.DragSize.Width AndAlso
           Math.Abs(e.Y - _dragStart.Y) < SystemInformation.DragSize.Height Then
            Exit Sub
        End If
        Dim quelle As PosTag = _dragQuelle
        ' Cleared before DoDragDrop, which blocks until the drop ends, so no second drag can start
        ' from further moves.
        _dragQuelle = Nothing
        DirectCast(sender, Button).DoDragDrop(quelle, DragDropEffects.Move)
    End Sub

    Private Sub Zelle_MouseUp(sender As Object, e As MouseEventArgs)
        _dragQuelle = Nothing
    End Sub

    Private Sub Zelle_DragEnter(sender As Object, e As DragEventArgs)
        ' Only PosTag data is accepted. Any other data leaves the effect at None, and the drop is
        ' refused.
        If e.Data.GetDataPresent(GetType(PosTag)) Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub

    Private Sub Zelle_DragDrop(sender As Object, e As DragEventArgs)
        Dim ziel As PosTag = CType(DirectCast(sender, Button).Tag, PosTag)
        Dim quelle As PosTag = DirectCast(e.Data.GetData(GetType(PosTag)), PosTag)
        If quelle Is Nothing Then Exit Sub
        ' Drops from another tab are ignored even though DragEnter accepted them, so a drag only
        ' rearranges cells of its own tab.
        If Not String.Equals(quelle.Tab, ziel.Tab, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If quelle.Zeile = ziel.Zeile AndAlso quelle.Spalte = ziel.Spalte Then Exit Sub
        Dim favQuelle As CoFavorit = _model.FavAt(quelle.Tab, quelle.Zeile, quelle.Spalte)
        ' The source is looked up again at drop time; if no favourite is there, there is nothing
        ' to move.
        If favQuelle Is Nothing Then Exit Sub
        ' Read before any position changes, because afterwards FavAt at the target would find the
        ' dragged favourite itself.
        Dim favZiel As CoFavorit = _model.FavAt(ziel.Tab, ziel.Zeile, ziel.Spalte)
        ' quelle <-> ziel tauschen (bzw. auf eine leere Zelle ziehen = verschieben)
        favQuelle.Zeile = ziel.Zeile
        favQuelle.Spalte = ziel.Spalte
        If favZiel IsNot Nothing Then
            favZiel.Zeile = quelle.Zeile
            favZiel.Spalte = quelle.Spalte
        End If
        ' Rebuilds so both cells show their new contents.
        BuildTabs()
    End Sub

    ' ---- Tab-Eigenschaften ----

    Private Function AktuelleTabNummer() As String
        ' Returns an empty string when no page is selected or its Tag is not a CoTab.
        If tcTabs.SelectedTab Is Nothing Then Return ""
        Dim t As CoTab = TryCast(tcTabs.SelectedTab.Tag, CoTab)
        Return If(t Is Nothing, "", t.Nummer)
    End Function

    Private Function AktuellerTab() As CoTab
        If tcTabs.SelectedTab Is Nothing Then Return Nothing
        Return TryCast(tcTabs.SelectedTab.Tag, CoTab)
    End Function

    Private Sub LadeTabEigenschaften()
        Dim t As CoTab = AktuellerTab()
        ' Only the number and name are cleared; the numeric fields, checkbox and colour button
        ' keep their last values.
        If t Is Nothing Then
            lblNummer.Text = ""
            txtTabName.Text = ""
            Exit Sub
        End If
        lblNummer.Text = t.Nummer
        txtTabName.Text = t.Name
        ' Clamped into the NumericUpDown range, so a tab with 12 columns shows 10 instead of
        ' throwing.
        numSpalten.Value = ClampDec(t.Spalten, 1, 10)
        numZeilen.Value = ClampDec(t.Zeilen, 1, 10)
        chkTabBack.Checked = t.BackColor.HasValue
        ' Set explicitly because CheckedChanged does not fire when Checked already has this value.
        btnTabBack.Enabled = chkTabBack.Checked
        ' A tab without its own colour sets the button back to the default, so no other tab's
        ' colour is kept.
        btnTabBack.BackColor = HtmlColor.Effective(t.BackColor, SystemColors.Control)
    End Sub

    Private Sub TabEigenschaftenUebernehmen(sender As Object, e As EventArgs)
        Dim t As CoTab = AktuellerTab()
        If t Is Nothing Then Exit Sub
        ' Panel edits take effect only here, where all fields are written to the tab at once.
        t.Name = txtTabName.Text.Trim()
        t.Spalten = CInt(numSpalten.Value)
        t.Zeilen = CInt(numZeilen.Value)
        ' Unticked stores Nothing, meaning no colour of its own. The CType makes both branches of
        ' If a Color?.
        t.BackColor = If(chkTabBack.Checked, CType(btnTabBack.BackColor, Color?), Nothing)
        ' Rebuilds for the new grid size and colour. The selection is restored by number, which
        ' did not change.
        BuildTabs()
    End Sub

    Private Sub TabHinzufuegen(sender As Object, e As EventArgs)
        ' InputBox returns an empty string on cancel, so cancelling and blank input both end at
        ' the next check.
        Dim nummer As String = InputBox("Tab-Nummer/ID (z.B. M, S2, 1):",
                                        "Tab hinzufügen").Trim()
        If nummer = "" Then Exit Sub
        ' A number that TabByNummer already finds is rejected, so tab numbers stay unique.
        If _model.TabByNummer(nummer) IsNot Nothing Then
            MessageBox.Show("Tab-Nummer existiert bereits.", "Hinweis",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' New tabs start with 3 columns and 6 rows and use their number as their name.
        _model.Tabs.Add(New CoTab() With {.Nummer = nummer, .Name = nummer,
                                          .Spalten = 3, .Zeilen = 6})
        BuildTabs()
        ' Selects the new tab, because BuildTabs restored the previous selection.
        For i As Integer = 0 To tcTabs.TabPages.Count - 1
            Dim t As CoTab = TryCast(tcTabs.TabPages(i).Tag, CoTab)
            If t IsNot Nothing AndAlso t.Nummer = nummer Then
                tcTabs.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Private Sub TabEntfernen(sender As Object, e As EventArgs)
        Dim t As CoTab = AktuellerTab()
        If t Is Nothing Then Exit Sub
        Dim ok As DialogResult = MessageBox.Show(
            String.Format("Tab '{0}' [{1}] und alle zugehörigen Favoriten löschen?",
                          t.Name, t.Nummer),
            "Tab entfernen", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If ok = DialogResult.Yes Then
            ' Favourites belong to a tab by its number, matched here without regard to case, and
            ' are removed before the tab itself.
            _model.Favoriten.RemoveAll(Function(f) String.Equals(f.Tab, t.Nummer,
                                                       StringComparison.OrdinalIgnoreCase))
            _model.Tabs.Remove(t)
            BuildTabs()
        End If
    End Sub

    ''' <summary>
    ''' Copies only the content fields; the target's tab, row and column stay unchanged.
    ''' </summary>
    Private Shared Sub KopiereWerte(quelle As CoFavorit, ziel As CoFavorit)
        ziel.Szenario = quelle.Szenario
        ziel.Name = quelle.Name
        ziel.BackColor = quelle.BackColor
        ziel.ForeColor = quelle.ForeColor
        ziel.PrioOverride = quelle.PrioOverride
        ziel.TextOverride = quelle.TextOverride
    End Sub

    ''' <summary>
    ''' Returns Decimal so the result can be assigned to NumericUpDown.Value directly. With min 1
    ''' and max 10, a value of 0 gives 1, 11 gives 10 and 5 stays 5.
    ''' </summary>
    Private Shared Function ClampDec(value As Integer, min As Integer, max As Integer) As Decimal
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function

End Class
