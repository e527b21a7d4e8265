''' <summary>
''' Hauptfenster: haelt das Modell des geoeffneten CallOut-Ordners und den
''' Favoriten-Designer; Laden, Validieren und Speichern laufen hier.
''' </summary>
Public Class frmMain

    Private Model As KonfigModell

    Public Sub New()
        BuildUi()
        AppIcon.Apply(Me)
        AddHandler Load, AddressOf OnFormLoad
    End Sub

    Private Sub BuildUi()
        Text = "Alarmmodul-Konfigurator"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1280, 800)
        MinimumSize = New Size(900, 600)

        Dim menu As New MenuStrip()
        Dim mDatei As New ToolStripMenuItem("&Datei")
        Dim mOeffnen As New ToolStripMenuItem("CallOut-&Ordner öffnen...", Nothing, AddressOf OnOeffnen) With {.ShortcutKeys = Keys.Control Or Keys.O}
        Dim mSpeichern As New ToolStripMenuItem("&Speichern", Nothing, AddressOf OnSpeichern) With {.ShortcutKeys = Keys.Control Or Keys.S}
        Dim mBeenden As New ToolStripMenuItem("&Beenden", Nothing, Sub() Close())
        mDatei.DropDownItems.AddRange(New ToolStripItem() {mOeffnen, mSpeichern, New ToolStripSeparator(), mBeenden})
        menu.Items.Add(mDatei)

        designer = New ucFavoritenDesigner()

        Dim strip As New StatusStrip()
        lblStatus = New ToolStripStatusLabel("Kein Ordner geladen.")
        strip.Items.Add(lblStatus)

        ' The Fill designer is added first, so the menu and status bar claim their edges before it.
        Controls.Add(designer)
        Controls.Add(strip)
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    ''' <summary>Ist das aktuelle Verzeichnis ein CallOut-Ordner,
    ''' wird er beim Start direkt geladen.</summary>
    Private Sub OnFormLoad(sender As Object, e As EventArgs)
        Dim ordner = Environment.CurrentDirectory
        If IO.File.Exists(IO.Path.Combine(ordner, CsvIO.FILE_FAVORITEN)) OrElse
           IO.File.Exists(IO.Path.Combine(ordner, CsvIO.FILE_TABS)) Then LadeOrdner(ordner)
    End Sub

    Private Sub OnOeffnen(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "CallOut-Ordner mit den CO_*.csv wählen"
            dlg.SelectedPath = Environment.CurrentDirectory
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            LadeOrdner(dlg.SelectedPath)
        End Using
    End Sub

    Private Sub LadeOrdner(ordner As String)
        Try
            ' If Load throws, Model keeps its previous value and the designer is not touched.
            Model = CsvIO.Load(ordner)
            designer.SetModel(Model)
            designer.RefreshFromModel()
            ZeigeStatus("Geladen")
            Text = $"Alarmmodul-Konfigurator - {ordner}"
        Catch ex As Exception
            MessageBox.Show("Fehler beim Laden:" & vbCrLf & ex.Message, "Fehler",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ZeigeStatus(aktion As String)
        lblStatus.Text = $"{aktion}: {Model.Folder}  |  {Model.Tabs.Count} Tabs, {Model.Favoriten.Count} Favoriten, " &
                         $"{Model.Szenarien.Count} Szenarien, {Model.Prioritaeten.Count} Prioritäten, " &
                         $"{Model.Texte.Count} Texte, {Model.Sirenenprogramme.Count} Sirenenprogramme"
    End Sub

    Private Sub OnSpeichern(sender As Object, e As EventArgs)
        If Model Is Nothing Then
            MessageBox.Show("Bitte zuerst einen Ordner öffnen.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        designer.ApplyToModel()

        ' Findings count as errors only when they start with "FEHLER"; warnings are shown but do
        ' not ask before saving.
        Dim befunde = Model.Validate()
        If befunde.Count > 0 Then
            Dim liste = String.Join(vbCrLf, befunde)
            If befunde.Any(Function(b) b.StartsWith("FEHLER")) Then
                If MessageBox.Show(liste & vbCrLf & vbCrLf & "Es liegen FEHLER vor. Trotzdem speichern?",
                                   "Validierung", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
            Else
                MessageBox.Show(liste, "Validierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If

        If Speichern() Then
            MessageBox.Show("Konfiguration gespeichert (vorherige Dateien als *.bak gesichert).",
                            "Gespeichert", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>Schreibt das Modell in den Ordner zurueck und baut die Anzeige neu auf.
    ''' Liefert False, wenn das Schreiben fehlschlug.</summary>
    Public Function Speichern() As Boolean
        Try
            CsvIO.Save(Model)
            designer.RefreshFromModel()
            ZeigeStatus("Gespeichert")
            Return True
        Catch ex As Exception
            MessageBox.Show("Fehler beim Speichern:" & vbCrLf & ex.Message, "Fehler",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

End Class
