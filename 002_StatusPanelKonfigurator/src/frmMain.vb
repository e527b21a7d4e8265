''' <summary>
''' Main window that hosts five editor views, each an IEditor on its own tab page, all working on
''' one KonfigModell loaded from a folder through CsvIO. Loading runs at startup when the current
''' directory is a configuration folder, or from the menu; it hands the new model to every editor
''' with SetModel and then calls RefreshFromModel on each. On each tab switch the page being left
''' writes its edits into the model and the newly shown page rereads it. Saving first applies the
''' visible page, validates, asks for confirmation on errors or a running TETRAcontrol, then writes
''' and refreshes all editors. Tab syncing and saving do nothing until a model has been loaded.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Stays Nothing until CsvIO.Load has returned a model.
    ''' </summary>
    Private Model As KonfigModell

    ''' <summary>
    ''' EditorMap finds the editor for a tab event, while Editoren keeps page order for the load and
    ''' save loops.
    ''' </summary>
    Private ReadOnly EditorMap As New Dictionary(Of TabPage, IEditor)
    Private ReadOnly Editoren As New List(Of IEditor)

    Public Sub New()
        BuildUi()
        AppIcon.Apply(Me)
        AddHandler Load, AddressOf OnFormLoad
    End Sub

    Private Sub BuildUi()
        Text = "StatusPanel-Konfigurator"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1280, 800)
        MinimumSize = New Size(900, 600)

        Dim menu As New MenuStrip()
        Dim mDatei As New ToolStripMenuItem("&Datei")
        Dim mOeffnen As New ToolStripMenuItem("TETRAcontrol-&Ordner öffnen...", Nothing, AddressOf OnOeffnen) With {.ShortcutKeys = Keys.Control Or Keys.O}
        Dim mSpeichern As New ToolStripMenuItem("&Speichern", Nothing, AddressOf OnSpeichern) With {.ShortcutKeys = Keys.Control Or Keys.S}
        Dim mBeenden As New ToolStripMenuItem("&Beenden", Nothing, Sub() Close())
        mDatei.DropDownItems.AddRange(New ToolStripItem() {mOeffnen, mSpeichern, New ToolStripSeparator(), mBeenden})
        menu.Items.Add(mDatei)

        tcMain = New TabControl() With {.Dock = DockStyle.Fill}
        ' Deselecting fires before Selected, so the old page applies its edits before the new one
        ' refreshes.
        AddHandler tcMain.Deselecting, AddressOf OnTabDeselecting
        AddHandler tcMain.Selected, AddressOf OnTabSelected

        designer = New ucPanelDesigner()
        panelsEditor = New ucPanelsEditor()
        tabsEditor = New ucTabsEditor()
        statusTexteEditor = New ucStatusTexteEditor()
        validierung = New ucValidierung()

        AddEditorPage("Vorschau (WYSIWYG)", designer)
        AddEditorPage("Panels", panelsEditor)
        AddEditorPage("Tabs", tabsEditor)
        AddEditorPage("StatusTexte", statusTexteEditor)
        ' Validierung must stay the last page, because OnSpeichern jumps to the last tab page to
        ' show errors.
        AddEditorPage("Validierung", validierung)

        Dim strip As New StatusStrip()
        lblStatus = New ToolStripStatusLabel("Kein Ordner geladen.")
        strip.Items.Add(lblStatus)

        ' The fill control is added first, so the menu and status strip claim their edges and the
        ' tab control takes the rest.
        Controls.Add(tcMain)
        Controls.Add(strip)
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    Private Sub AddEditorPage(titel As String, editor As IEditor)
        Dim tp As New TabPage(titel)
        ' Every editor must also be a Control, or DirectCast throws InvalidCastException.
        Dim ctl = DirectCast(editor, Control)
        ctl.Dock = DockStyle.Fill
        tp.Controls.Add(ctl)
        tcMain.TabPages.Add(tp)
        EditorMap(tp) = editor
        Editoren.Add(editor)
    End Sub

    Private Sub OnTabDeselecting(sender As Object, e As TabControlCancelEventArgs)
        ' Before the first load the editors have no model to apply to.
        If Model Is Nothing OrElse e.TabPage Is Nothing Then Return
        Dim ed As IEditor = Nothing
        If EditorMap.TryGetValue(e.TabPage, ed) Then
            ed.ApplyToModel()
        End If
    End Sub

    Private Sub OnTabSelected(sender As Object, e As TabControlEventArgs)
        If Model Is Nothing OrElse e.TabPage Is Nothing Then Return
        Dim ed As IEditor = Nothing
        If EditorMap.TryGetValue(e.TabPage, ed) Then
            ed.RefreshFromModel()
        End If
    End Sub

    ''' <summary>Ist das aktuelle Verzeichnis ein Konfigurationsordner,
    ''' wird er beim Start direkt geladen.</summary>
    Private Sub OnFormLoad(sender As Object, e As EventArgs)
        Dim ordner = Environment.CurrentDirectory
        ' An ordinary working directory simply starts empty.
        If CsvIO.IstKonfigOrdner(ordner) Then LadeOrdner(ordner)
    End Sub

    Private Sub OnOeffnen(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "TETRAcontrol-Ordner mit StatusPanel.csv, StatusPanelTabs.csv und ISSI.csv wählen"
            dlg.SelectedPath = Environment.CurrentDirectory
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            If Not CsvIO.IstKonfigOrdner(dlg.SelectedPath) Then
                ' Answering No cancels; Yes loads a folder without StatusPanel.csv.
                If MessageBox.Show("In diesem Ordner wurde keine StatusPanel.csv gefunden." & vbCrLf & "Trotzdem öffnen (es wird eine neue Konfiguration angelegt)?",
                                   "Hinweis", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            End If
            LadeOrdner(dlg.SelectedPath)
        End Using
    End Sub

    Private Sub LadeOrdner(ordner As String)
        Try
            ' Declining the warning returns without loading and keeps the previous model.
            If Not WarnungTetracontrol("Der Ordner wird geladen") Then Return
            Model = CsvIO.Load(ordner)
            ' Every editor first receives the new model, and only then are all editors refreshed.
            For Each ed In Editoren
                ed.SetModel(Model)
            Next
            For Each ed In Editoren
                ed.RefreshFromModel()
            Next
            lblStatus.Text = $"Geladen: {ordner}  |  {Model.Tabs.Count} Tabs, {Model.Panels.Count} Panels, " &
                             $"{Model.StatusTexte.Count} StatusTexte, {Model.IssiMap.Count} ISSIs, " &
                             $"{Model.TmeMap.Count} Melder, {Model.TseMap.Count} Sirenen"
            Text = $"StatusPanel-Konfigurator - {ordner}"
        Catch ex As Exception
            MessageBox.Show("Fehler beim Laden:" & vbCrLf & ex.Message, "Fehler",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OnSpeichern(sender As Object, e As EventArgs)
        If Model Is Nothing Then
            MessageBox.Show("Bitte zuerst einen Ordner öffnen.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Needed because the visible page's edits only reach the model on a tab switch, which has
        ' not happened here.
        AktuellenEditorUebernehmen()

        Dim befunde = Model.Validate()
        ' Only findings starting with "FEHLER" count as errors; other findings never block saving.
        Dim hatFehler = befunde.Any(Function(b) b.StartsWith("FEHLER"))
        ' Refreshed so the validation page shows the findings just computed.
        validierung.RefreshFromModel()

        If hatFehler Then
            tcMain.SelectedTab = tcMain.TabPages(tcMain.TabPages.Count - 1)
            If MessageBox.Show("Es liegen FEHLER vor (siehe Validierung). Trotzdem speichern?",
                               "Validierung", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        End If

        If Not WarnungTetracontrol("Gespeicherte Änderungen könnten sofort überschrieben werden") Then Return

        Try
            CsvIO.Save(Model)
            ' Refreshed because editors reread the model after it has been written.
            For Each ed In Editoren
                ed.RefreshFromModel()
            Next
            lblStatus.Text = $"Gespeichert: {Model.Folder}  ({DateTime.Now:HH:mm:ss})"
            MessageBox.Show("Konfiguration gespeichert (vorherige Dateien als *.bak gesichert).",
                            "Gespeichert", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Fehler beim Speichern:" & vbCrLf & ex.Message, "Fehler",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AktuellenEditorUebernehmen()
        If Model Is Nothing OrElse tcMain.SelectedTab Is Nothing Then Return
        Dim ed As IEditor = Nothing
        If EditorMap.TryGetValue(tcMain.SelectedTab, ed) Then
            ed.ApplyToModel()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when TETRAcontrol is not running; otherwise it returns True only when the user
    ''' answers Yes.
    ''' </summary>
    Private Function WarnungTetracontrol(kontext As String) As Boolean
        If Not CsvIO.TetracontrolLaeuft() Then Return True
        Return MessageBox.Show("TETRAcontrol läuft gerade!" & vbCrLf & vbCrLf &
                               "Das Programm schreibt StatusPanel.csv im laufenden Betrieb selbst zurück. " &
                               kontext & "." & vbCrLf & vbCrLf &
                               "Es wird dringend empfohlen, TETRAcontrol vorher zu beenden. Trotzdem fortfahren?",
                               "TETRAcontrol läuft", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
    End Function

End Class
