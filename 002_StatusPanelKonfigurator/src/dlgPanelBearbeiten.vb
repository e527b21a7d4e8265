''' <summary>
''' Dialog zum Anlegen und Bearbeiten eines Statusfeldes. Die ISSI kann
''' direkt eingegeben oder ueber den Suchdialog ausgewaehlt werden.
''' </summary>
Public Class dlgPanelBearbeiten

    ''' <summary>
    ''' Model that supplies the tab list for the link choices and the ISSI, TME and TSE maps for the
    ''' name lookup; it is also handed to the picker dialog.
    ''' </summary>
    Private ReadOnly _model As KonfigModell
    ''' <summary>
    ''' Only OnOk writes the accepted values into this panel; Cancel and "Feld löschen" leave it
    ''' unchanged.
    ''' </summary>
    Private ReadOnly _panel As SpPanel

    ''' <summary>
    ''' Lets the caller read the edited panel after the dialog has closed.
    ''' </summary>
    Public ReadOnly Property Panel As SpPanel
        Get
            Return _panel
        End Get
    End Property

    ''' <summary>True, wenn das Panel im Dialog geloescht werden soll
    ''' (Button "Feld loeschen").</summary>
    Public Property Geloescht As Boolean

    ''' <summary>
    ''' istNeu switches the window title and disables the delete button.
    ''' </summary>
    Public Sub New(model As KonfigModell, panel As SpPanel, istNeu As Boolean)
        _model = model
        _panel = panel
        ' BuildUi must run before LadeWerte because it creates the controls that LadeWerte fills.
        BuildUi(istNeu)
        AppIcon.Apply(Me)
        LadeWerte()
    End Sub

    Private Sub BuildUi(istNeu As Boolean)
        Text = If(istNeu, "Statusfeld hinzufügen", "Statusfeld bearbeiten")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(560, 560)

        ' y is the top of the current row, and each section adds its height plus spacing: the
        ' position label sits at 12, the ISSI row at 42, the "Zusatz-ISSIs" list at 378 and the
        ' buttons at 464, which still fits the 560-pixel client height.
        Dim y As Integer = 12

        ' Position (nur Anzeige)
        Add(New Label() With {.Text = $"Position: Tab {_panel.Tab}  /  Zeile {_panel.Zeile}  /  Spalte {_panel.Spalte}", .Left = 12, .Top = y, .Width = 520, .Font = New Font(Font, FontStyle.Bold)})
        y += 30

        ' ISSI
        Add(New Label() With {.Text = "ISSI:", .Left = 12, .Top = y + 3, .Width = 115})
        txtIssi = New TextBox() With {.Left = 130, .Top = y, .Width = 200}
        ' The name label is refreshed on every text change, so it follows both typed ISSIs and
        ' ones chosen in the picker.
        AddHandler txtIssi.TextChanged, Sub() ZeigeIssiName()
        Add(txtIssi)
        Dim btnWaehlen As New Button() With {.Left = 336, .Top = y - 1, .Width = 94, .Text = "Auswählen..."}
        AddHandler btnWaehlen.Click, AddressOf IssiWaehlen
        Add(btnWaehlen)
        y += 26
        lblIssiName = New Label() With {.Left = 130, .Top = y, .Width = 300, .ForeColor = Color.DimGray}
        Add(lblIssiName)
        y += 26

        ' Text
        Add(New Label() With {.Text = "Text (leer = Name" & vbCrLf & "aus Stammdaten):", .Left = 12, .Top = y, .Width = 115, .Height = 32})
        txtText = New TextBox() With {.Left = 130, .Top = y, .Width = 300, .Multiline = True, .Height = 46, .ScrollBars = ScrollBars.Vertical}
        Add(txtText)
        y += 52
        Add(New Label() With {.Text = "(Zeilenumbruch = \n in der CSV; ';' ist nicht erlaubt)", .Left = 130, .Top = y, .Width = 300, .ForeColor = Color.DimGray})
        y += 26

        ' Link/Aktion
        Add(New Label() With {.Text = "Link/Aktion:", .Left = 12, .Top = y + 3, .Width = 115})
        ' DropDown style allows free text as well as the offered entries: an empty entry plus "$T"
        ' and the tab number, so tab 3 becomes "$T3".
        cmbLink = New ComboBox() With {.Left = 130, .Top = y, .Width = 300, .DropDownStyle = ComboBoxStyle.DropDown}
        cmbLink.Items.Add("")
        For Each t In _model.Tabs
            cmbLink.Items.Add("$T" & t.Nummer)
        Next
        Add(cmbLink)
        y += 30

        ' Schriftgroessen
        Add(New Label() With {.Text = "Schriftgr. Name %:", .Left = 12, .Top = y + 3, .Width = 115})
        ' Both scales run from 10 to 800 percent; LadeWerte clamps stored values into this range
        ' because NumericUpDown rejects values outside Minimum and Maximum.
        numFontText = New NumericUpDown() With {.Left = 130, .Top = y, .Width = 80, .Minimum = 10, .Maximum = 800, .Value = 100}
        Add(numFontText)
        Add(New Label() With {.Text = "Status %:", .Left = 220, .Top = y + 3, .Width = 60})
        numFontStatus = New NumericUpDown() With {.Left = 285, .Top = y, .Width = 80, .Minimum = 10, .Maximum = 800, .Value = 100}
        Add(numFontStatus)
        y += 32

        ' Farben
        chkFore = New CheckBox() With {.Left = 130, .Top = y, .Width = 130, .Text = "eigene Textfarbe"}
        ' The colour button is usable only while its checkbox is ticked.
        AddHandler chkFore.CheckedChanged, Sub() btnFore.Enabled = chkFore.Checked
        Add(chkFore)
        btnFore = New Button() With {.Left = 270, .Top = y - 2, .Width = 160, .Text = "Farbe..."}
        AddHandler btnFore.Click, Sub() WaehleFarbe(btnFore)
        Add(btnFore)
        y += 30
        chkBack = New CheckBox() With {.Left = 130, .Top = y, .Width = 130, .Text = "eigener Hintergrund"}
        AddHandler chkBack.CheckedChanged, Sub() btnBack.Enabled = chkBack.Checked
        Add(chkBack)
        btnBack = New Button() With {.Left = 270, .Top = y - 2, .Width = 160, .Text = "Farbe..."}
        AddHandler btnBack.Click, Sub() WaehleFarbe(btnBack)
        Add(btnBack)
        y += 26
        Add(New Label() With {.Text = "Beide Farben gleich = Feld wird in Statusfarbe gefüllt.", .Left = 130, .Top = y, .Width = 300, .ForeColor = Color.DimGray})
        y += 26

        ' Ausrichtung / Spannen
        Add(New Label() With {.Text = "Ausrichtung:", .Left = 12, .Top = y + 3, .Width = 115})
        cmbAusrichtung = New ComboBox() With {.Left = 130, .Top = y, .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' The index order is the contract with LadeWerte and OnOk: 0 means "C", 1 means "L" and 2
        ' means "R".
        cmbAusrichtung.Items.AddRange(New Object() {"zentriert", "links (AL)", "rechts (AR)"})
        cmbAusrichtung.SelectedIndex = 0
        Add(cmbAusrichtung)
        y += 30
        Add(New Label() With {.Text = "Spalten-Spann:", .Left = 12, .Top = y + 3, .Width = 115})
        ' The column span is limited to 1 to 6 and the row span to 1 to 4.
        numColSpan = New NumericUpDown() With {.Left = 130, .Top = y, .Width = 60, .Minimum = 1, .Maximum = 6, .Value = 1}
        Add(numColSpan)
        Add(New Label() With {.Text = "Zeilen-Spann:", .Left = 200, .Top = y + 3, .Width = 85})
        numRowSpan = New NumericUpDown() With {.Left = 290, .Top = y, .Width = 60, .Minimum = 1, .Maximum = 4, .Value = 1}
        Add(numRowSpan)
        y += 32

        ' Zusatz-ISSIs
        Add(New Label() With {.Text = "Zusatz-ISSIs:", .Left = 12, .Top = y + 3, .Width = 115})
        lstZusatz = New ListBox() With {.Left = 130, .Top = y, .Width = 200, .Height = 78}
        Add(lstZusatz)
        Dim btnZusatzAdd As New Button() With {.Left = 336, .Top = y, .Width = 94, .Text = "Hinzufügen"}
        AddHandler btnZusatzAdd.Click, AddressOf ZusatzHinzufuegen
        Add(btnZusatzAdd)
        Dim btnZusatzDel As New Button() With {.Left = 336, .Top = y + 28, .Width = 94, .Text = "Entfernen"}
        AddHandler btnZusatzDel.Click, AddressOf ZusatzEntfernen
        Add(btnZusatzDel)
        y += 86

        ' Buttons
        Dim btnLoeschen As New Button() With {.Left = 12, .Top = y, .Width = 110, .Text = "Feld löschen"}
        ' Deleting closes with OK without validating or touching _panel, so the caller must check
        ' Geloescht to tell it apart from a normal OK.
        AddHandler btnLoeschen.Click, Sub()
                                          Geloescht = True
                                          DialogResult = DialogResult.OK
                                          Close()
                                      End Sub
        ' The button is only enabled when an existing panel is being edited.
        btnLoeschen.Enabled = Not istNeu
        Add(btnLoeschen)

        ' OnOk sets DialogResult to OK only for valid input. A DialogResult on the button would
        ' close the form under Mono even when OnOk resets it to None.
        Dim btnOk As New Button() With {.Left = 330, .Top = y, .Width = 100, .Text = "OK"}
        AddHandler btnOk.Click, AddressOf OnOk
        Add(btnOk)
        ' This DialogResult closes the form with Cancel, and CancelButton also maps the Escape key
        ' to it.
        Dim btnCancel As New Button() With {.Left = 436, .Top = y, .Width = 100, .Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
        Add(btnCancel)
        CancelButton = btnCancel
    End Sub

    Private Sub Add(c As Control)
        Controls.Add(c)
    End Sub

    Private Sub LadeWerte()
        txtIssi.Text = _panel.ISSI
        txtText.Text = _panel.Text
        cmbLink.Text = _panel.Link
        ' Stored scales are clamped before assignment, so 900 shows as 800 and 5 as 10.
        numFontText.Value = Math.Max(10, Math.Min(800, _panel.FontScaleText))
        numFontStatus.Value = Math.Max(10, Math.Min(800, _panel.FontScaleStatus))

        chkFore.Checked = _panel.ForeColor.HasValue
        ' Set explicitly because CheckedChanged does not fire when Checked stays at its initial
        ' False, which would leave the button enabled.
        btnFore.Enabled = chkFore.Checked
        If _panel.ForeColor.HasValue Then SetzeFarbe(btnFore, _panel.ForeColor.Value)
        chkBack.Checked = _panel.BackColor.HasValue
        btnBack.Enabled = chkBack.Checked
        If _panel.BackColor.HasValue Then SetzeFarbe(btnBack, _panel.BackColor.Value)

        ' Any value other than "L" or "R", including an empty one, shows as centred.
        Select Case _panel.Ausrichtung()
            Case "L" : cmbAusrichtung.SelectedIndex = 1
            Case "R" : cmbAusrichtung.SelectedIndex = 2
            Case Else : cmbAusrichtung.SelectedIndex = 0
        End Select
        numColSpan.Value = _panel.ColSpan()
        numRowSpan.Value = _panel.RowSpan()

        ' The list holds its own copy of the entries, so adding and removing only reach the panel
        ' in OnOk.
        For Each z In _panel.ZusatzIssis
            lstZusatz.Items.Add(z)
        Next

        ' Called directly because setting an empty ISSI onto the empty text box raises no
        ' TextChanged, which would leave the label blank.
        ZeigeIssiName()
    End Sub

    ''' <summary>
    ''' The trimmed input is normalised and then looked up in the vehicle/radio map, then the TME
    ''' map, then the TSE map, and the first hit wins; empty input gets its own hint instead of a
    ''' lookup.
    ''' </summary>
    Private Sub ZeigeIssiName()
        Dim norm As String = txtIssi.Text.Trim()
        If norm = "" Then
            lblIssiName.Text = "(leer = reines Textfeld ohne Status)"
            Return
        End If
        norm = KonfigModell.NormIssi(norm)
        Dim iw As IssiInfo = Nothing
        If _model.IssiMap.TryGetValue(norm, iw) Then
            lblIssiName.Text = "Fahrzeug/Funk: " & iw.Klartext
            Return
        End If
        Dim tw As TmeInfo = Nothing
        If _model.TmeMap.TryGetValue(norm, tw) Then
            lblIssiName.Text = "Melder (TME): " & tw.NameKurz
            Return
        End If
        Dim ts As TseInfo = Nothing
        If _model.TseMap.TryGetValue(norm, ts) Then
            lblIssiName.Text = "Sirene (TSE): " & ts.Name
            Return
        End If
        lblIssiName.Text = "In keiner Stammdatenliste gefunden."
    End Sub

    Private Sub IssiWaehlen(sender As Object, e As EventArgs)
        ' The picker opens with the current ISSI; only OK replaces the text, which in turn updates
        ' the name label.
        Using dlg As New dlgIssiPicker(_model, txtIssi.Text.Trim())
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtIssi.Text = dlg.AusgewaehlteIssi
            End If
        End Using
    End Sub

    Private Sub ZusatzHinzufuegen(sender As Object, e As EventArgs)
        ' The limit is checked before the picker opens, so a full list never shows the picker.
        If lstZusatz.Items.Count >= SpPanel.MaxZusatzIssis Then
            MessageBox.Show($"Es sind maximal {SpPanel.MaxZusatzIssis} Zusatz-ISSIs möglich.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg As New dlgIssiPicker(_model, "")
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim werte As String = dlg.AusgewaehlteIssi.Trim()
            If werte = "" Then Return
            ' Zusatz-ISSIs werden in TETRAcontrol nur bei numerischen Eintraegen gelesen
            If Not werte.All(AddressOf Char.IsDigit) Then
                MessageBox.Show("Zusatz-ISSIs müssen numerisch sein - TETRAcontrol verwirft andere Werte.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Duplicates are ignored silently.
            If Not lstZusatz.Items.Contains(werte) Then lstZusatz.Items.Add(werte)
        End Using
    End Sub

    Private Sub ZusatzEntfernen(sender As Object, e As EventArgs)
        ' Nothing happens when no entry is selected.
        If lstZusatz.SelectedIndex >= 0 Then lstZusatz.Items.RemoveAt(lstZusatz.SelectedIndex)
    End Sub

    Private Sub WaehleFarbe(btn As Button)
        Using dlg As New ColorDialog()
            dlg.FullOpen = True
            ' The picker starts at the button's background, which holds the previously chosen
            ' colour.
            dlg.Color = btn.BackColor
            If dlg.ShowDialog(Me) = DialogResult.OK Then SetzeFarbe(btn, dlg.Color)
        End Using
    End Sub

    ''' <summary>
    ''' The button doubles as the colour store: OnOk reads BackColor as the value, the text shows
    ''' its hex form, and the text turns white when brightness is below 0.5 (for example a dark
    ''' navy) and black otherwise.
    ''' </summary>
    Private Shared Sub SetzeFarbe(btn As Button, c As Color)
        btn.BackColor = c
        btn.Text = HtmlColor.ToHex(c)
        btn.ForeColor = If(c.GetBrightness() < 0.5, Color.White, Color.Black)
    End Sub

    Private Sub OnOk(sender As Object, e As EventArgs)
        ' A ';' in ISSI, text or link stops the save; otherwise every field is written to _panel
        ' and DialogResult is set to OK, which closes the modal dialog.
        If txtText.Text.Contains(";") OrElse txtIssi.Text.Contains(";") OrElse cmbLink.Text.Contains(";") Then
            MessageBox.Show("ISSI, Text und Link dürfen kein ';' enthalten - das würde die CSV-Struktur zerstören.", "Ungültiger Text", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' DialogResult stays None, which keeps the dialog open, so the input can be corrected.
            Return
        End If
        ' ISSI and link are trimmed, while the text is kept exactly as typed, including its line
        ' breaks.
        _panel.ISSI = txtIssi.Text.Trim()
        _panel.Text = txtText.Text
        _panel.Link = cmbLink.Text.Trim()
        _panel.FontScaleText = CInt(numFontText.Value)
        _panel.FontScaleStatus = CInt(numFontStatus.Value)
        ' An unticked checkbox stores Nothing, so the panel has no colour of its own.
        _panel.ForeColor = If(chkFore.Checked, btnFore.BackColor, CType(Nothing, Color?))
        _panel.BackColor = If(chkBack.Checked, btnBack.BackColor, CType(Nothing, Color?))
        ' "C" covers index 0 and any other index.
        Dim ausrichtung As String = "C"
        If cmbAusrichtung.SelectedIndex = 1 Then ausrichtung = "L"
        If cmbAusrichtung.SelectedIndex = 2 Then ausrichtung = "R"
        _panel.SetzeOptionen(ausrichtung, CInt(numColSpan.Value), CInt(numRowSpan.Value))
        ' The list is replaced as a whole and keeps the order of the list box.
        _panel.ZusatzIssis.Clear()
        For Each z As Object In lstZusatz.Items
            _panel.ZusatzIssis.Add(CStr(z))
        Next
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
