' A WinForms editor for the panels and tabs of a shared KonfigModell, which it changes in place.
' BuildUi lays out a side panel for tab properties and a split container: the TabControl holds one
' page per tab except tab "0", and the second pane shows tab "0" as the quick-select area.
' RefreshFromModel calls BuildTabs, which rebuilds the pages, draws the grid for the selected page
' only, and draws the quick-select grid. Each grid cell carries a ZellPos tag. Clicks open
' dlgPanelBearbeiten, and drag and drop swaps positions within one tab; after each change the
' affected grids are rendered again. SetModel must come before RefreshFromModel, because while the
' model is Nothing the build methods return early.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D

''' <summary>
''' Editor-Seite „Panels": Tab-Auswahl, WYSIWYG-Panelraster und
''' Schnellauswahlbereich (Tab "0").
''' 
''' Editiert wird nach dem IEditor-Vertrag direkt am gemeinsamen
''' <see cref="KonfigModell"/> – jede Änderung ist sofort sichtbar, ApplyToModel
''' hat nichts zu tun: die Panels leben bereits im Modell.
'''
''' Raster:
'''  - Zelle anklicken  = Panel anlegen oder bearbeiten (dlgPanelBearbeiten)
'''  - Panel ziehen     = innerhalb des Tabs verschieben (Belegung tauschen)
'''  - Spannweiten-Kollisionen / Überhänge werden rot umrandet
''' </summary>
Partial Public Class ucPanelDesigner
    Implements IEditor

    ' Feste Pixelbasis je Schriftart; mit Panel.Schriftgröße (%) skaliert.
    Private Const BaseNameSize As Single = 10.5F
    Private Const BaseStatusSize As Single = 13.0F
    ''' <summary>
    ''' The siren sizes are used only for Sirene panels, which draw a smaller name and a
    ''' regular-weight status line.
    ''' </summary>
    Private Const BaseSirenNameSize As Single = 9.5F
    Private Const BaseSirenStatusSize As Single = 8.5F

    ''' <summary>
    ''' Shared model reference; it stays Nothing until SetModel, and the render methods skip their
    ''' work while it is Nothing.
    ''' </summary>
    Private _model As KonfigModell

    ''' <summary>
    ''' Drag source, set in Zelle_MouseDown only when the press lands on an occupied cell. It is
    ''' cleared on every MouseDown and MouseUp, and as soon as a drag starts, so one press starts at
    ''' most one drag.
    ''' </summary>
    Private _dragQuelle As ZellPos
    ''' <summary>
    ''' Press position in the coordinates of the pressed control, compared against
    ''' SystemInformation.DragSize in Zelle_MouseMove.
    ''' </summary>
    Private _dragStart As Point

    ''' <summary>
    ''' Only the controls are built here; the grids appear once SetModel and RefreshFromModel have
    ''' been called.
    ''' </summary>
    Public Sub New()
        BuildUi()
    End Sub

#Region "UI aufbauen"

    Private Sub BuildUi()
        Me.Dock = DockStyle.Fill

        splMain = New SplitContainer With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterDistance = 400
        }

        tcTabs = New TabControl With {.Dock = DockStyle.Fill}
        AddHandler tcTabs.SelectedIndexChanged, AddressOf TabGewechselt
        splMain.Panel1.Controls.Add(tcTabs)


        ' Pane 2 hosts the quick-select grid; black matches the fallback colour used when tab "0"
        ' has no colour of its own.
        splMain.Panel2.BackColor = Color.Black

        Me.Controls.Add(splMain)
        ' The left-docked side panel is added after the fill-docked split container, so it is laid
        ' out first and keeps its 215 pixels while the split container takes the rest.
        Me.Controls.Add(BuildSeitenpanel())

    End Sub

    Private Function BuildSeitenpanel() As Panel
        ' y is the running top offset; each row of labels and inputs moves it down by a fixed
        ' step.
        Dim p As New Panel With {.Dock = DockStyle.Left, .Width = 215, .Padding = New Padding(8)}
        Dim y As Integer = 8

        Dim btnPlus As New Button With {.Left = 8, .Top = y, .Width = 95, .Text = "Tab +"}
        AddHandler btnPlus.Click, AddressOf TabHinzufuegen
        Dim btnMinus As New Button With {.Left = 108, .Top = y, .Width = 95, .Text = "Tab -"}
        AddHandler btnMinus.Click, AddressOf TabEntfernen
        p.Controls.AddRange(New Control() {btnPlus, btnMinus})
        y += 40

        p.Controls.Add(New Label With {
            .Text = "Tab-Eigenschaften", .Left = 8, .Top = y, .Width = 195,
            .Font = New Drawing.Font(Me.Font, FontStyle.Bold)})
        y += 24

        p.Controls.Add(New Label With {.Text = "ID:", .Left = 8, .Top = y + 3, .Width = 70})
        lblNummer = New Label With {.Left = 80, .Top = y + 3, .Width = 120,
            .Font = New Drawing.Font(Me.Font, FontStyle.Bold)}
        p.Controls.Add(lblNummer)
        y += 28

        p.Controls.Add(New Label With {.Text = "Name:", .Left = 8, .Top = y + 3, .Width = 70})
        txtTabName = New TextBox With {.Left = 80, .Top = y, .Width = 123}
        p.Controls.Add(txtTabName)
        y += 30

        p.Controls.Add(New Label With {.Text = "Spalten:", .Left = 8, .Top = y + 3, .Width = 70})
        ' The ranges 1–25 and 1–30 also bind the model, because LadeTabEigenschaften assigns a
        ' tab's Spalten and Zeilen to these controls' Value.
        numSpalten = New NumericUpDown With {.Left = 80, .Top = y, .Width = 60, .Minimum = 1, .Maximum = 25}
        p.Controls.Add(numSpalten)
        y += 30

        p.Controls.Add(New Label With {.Text = "Zeilen:", .Left = 8, .Top = y + 3, .Width = 70})
        numZeilen = New NumericUpDown With {.Left = 80, .Top = y, .Width = 60, .Minimum = 1, .Maximum = 30}
        p.Controls.Add(numZeilen)
        y += 30

        chkTabBack = New CheckBox With {.Left = 8, .Top = y, .Width = 130, .Text = "eigene Farbe"}
        ' The colour button is usable only while the tab has its own colour.
        AddHandler chkTabBack.CheckedChanged, Sub() btnTabBack.Enabled = chkTabBack.Checked
        p.Controls.Add(chkTabBack)
        btnTabBack = New Button With {.Left = 143, .Top = y - 2, .Width = 60, .Text = "..."}
        ' The chosen colour is held only in the button's BackColor; the model gets it when
        ' "Tab-Änderungen übernehmen" is pressed.
        AddHandler btnTabBack.Click,
            Sub()
                Using dlg As New ColorDialog()
                    dlg.FullOpen = True
                    dlg.Color = btnTabBack.BackColor
                    If dlg.ShowDialog(Me) = DialogResult.OK Then btnTabBack.BackColor = dlg.Color
                End Using
            End Sub
        p.Controls.Add(btnTabBack)
        y += 34

        ' Edits to name, size and colour reach the model only through this button, which calls
        ' TabEigenschaftenUebernehmen.
        Dim btnUebernehmen As New Button With {.Left = 8, .Top = y, .Width = 195, .Text = "Tab-Änderungen übernehmen"}
        AddHandler btnUebernehmen.Click, AddressOf TabEigenschaftenUebernehmen
        p.Controls.Add(btnUebernehmen)
        y += 36

        ' Filled by LadeTabEigenschaften with the panel count of the tab and a short usage guide.
        lblInfo = New Label With {.Left = 8, .Top = y, .Width = 198, .Height = 150,
            .ForeColor = Color.DimGray}
        p.Controls.Add(lblInfo)

        Return p
    End Function

#End Region

#Region "IEditor"

    ''' <summary>
    ''' Only stores the reference; nothing is redrawn until RefreshFromModel.
    ''' </summary>
    Public Sub SetModel(model As KonfigModell) Implements IEditor.SetModel
        _model = model
    End Sub

    Public Sub ApplyToModel() Implements IEditor.ApplyToModel
        ' Alle Änderungen werden direkt am Modell vorgenommen – nichts zu tun.
    End Sub

    ''' <summary>
    ''' Rebuilds the pages, both grids and the side panel from the model.
    ''' </summary>
    Public Sub RefreshFromModel() Implements IEditor.RefreshFromModel
        BuildTabs()
    End Sub

#End Region

#Region "Tabs / Raster"

    ' In den Tab-Seiten wird der Tab mitgeführt (über "Tag");
    ' die Position allein entscheidet nie über die Anzeige.

    Private Sub BuildTabs()
        If _model Is Nothing Then Return
        ' The selected tab's number is read before the pages are discarded, so the same tab can be
        ' selected again afterwards.
        Dim aktuell As String = AktuelleTabNummer()

        ' Layout is suspended while all pages are replaced, so the TabControl is not laid out once
        ' per page.
        tcTabs.SuspendLayout()
        ' Clear only removes the pages; disposing them frees their handles and the grid on the
        ' selected one.
        Dim alteSeiten As TabPage() = tcTabs.TabPages.Cast(Of TabPage)().ToArray()
        tcTabs.TabPages.Clear()
        For Each seite As TabPage In alteSeiten : seite.Dispose() : Next
        For Each t As SpTab In _model.Tabs
            ' Tab "0" gets no page; RenderSchnellauswahl shows it in the second pane instead.
            If t.Nummer <> "0" Then
                ' The page text shows name and number, for example "Gruppe [GN]", and Tag carries
                ' the SpTab for every later lookup.
                tcTabs.TabPages.Add(New TabPage With {
                    .Text = String.Format("{0} [{1}]", t.Name, t.Nummer),
                    .Tag = t,
                    .BackColor = SystemColors.Control})
            End If
        Next
        tcTabs.ResumeLayout()

        ' Gemerkten Tab wieder wählen – über die Nummer, nicht über die Position.
        For i As Integer = 0 To tcTabs.TabPages.Count - 1
            Dim t As SpTab = TryCast(tcTabs.TabPages(i).Tag, SpTab)
            ' The number comparison ignores case. If no page matches, for example after the tab
            ' was removed, the selection stays where the TabControl put it.
            If t IsNot Nothing AndAlso String.Equals(t.Nummer, aktuell, StringComparison.OrdinalIgnoreCase) Then
                tcTabs.SelectedIndex = i
                Exit For
            End If
        Next
        ' SelectedIndexChanged feuert oft nicht erneut wenn der Index gleich bleibt:
        RenderAktuelleSeite()
        ' Tab "0" is redrawn here as well, because its position and colour may have changed.
        RenderSchnellauswahl()
        LadeTabEigenschaften()
    End Sub

    ''' <summary>
    ''' A tab switch leaves the quick-select area untouched, so only the page grid and the side
    ''' panel are refreshed.
    ''' </summary>
    Private Sub TabGewechselt(sender As Object, e As EventArgs)
        ' Nur die Raster neu aufbauen und Eigenschaften laden
        RenderAktuelleSeite()
        LadeTabEigenschaften()
    End Sub

    ''' <summary>
    ''' Only the selected page holds a grid; other pages are emptied, so a single set of cell
    ''' controls and fonts exists for the pages at any time.
    ''' </summary>
    Private Sub RenderAktuelleSeite()
        If _model Is Nothing Then Return
        ' Inaktive Seiten leeren, nur die aktuelle Seite trägt das große Raster:
        For Each tp As TabPage In tcTabs.TabPages
            If tp IsNot tcTabs.SelectedTab AndAlso tp.Controls.Count > 0 Then
                LeereControls(tp)
            End If
        Next
        Dim seite As TabPage = tcTabs.SelectedTab
        If seite Is Nothing Then Return
        Dim t As SpTab = TryCast(seite.Tag, SpTab)
        If t Is Nothing Then Return

        LeereControls(seite)
        ' Without its own colour the page is black, like the grid it holds.
        seite.BackColor = HtmlColor.Effective(t.BackColor, Color.Black)
        seite.Controls.Add(BuildRaster(t))
    End Sub

    Private Sub RenderSchnellauswahl()
        ' The old grid is removed first, so it is disposed even when the area ends up collapsed.
        LeereControls(splMain.Panel2)
        If _model Is Nothing Then Return
        ' The quick-select area is looked up by the fixed number "0"; if the model has no such
        ' tab, the pane stays collapsed.
        Dim schnellTab As SpTab = _model.TabByNummer("0")
        If schnellTab Is Nothing Then
            splMain.Panel2Collapsed = True
            Return
        End If

        ' Position entscheidet über die Einbindung:
        '  u = unten: horizontaler Splitter, aktuelle Seite oben
        '  r = rechts: vertikaler Splitter, aktuelle Seite links
        '  h/v = Schnellauswahlbereich wird verborgen
        Select Case schnellTab.Position()
            ' 'r' turns the split vertical, so the quick-select grid sits to the right of the
            ' pages.
            Case "r"c
                splMain.Orientation = Orientation.Vertical
                splMain.Panel2Collapsed = False
            Case "h"c, "v"c
                splMain.Panel2Collapsed = True
                Return
            ' Any other value, including 'u', puts the area below the pages.
            Case Else                       ' "u" oder noch leer -> unten.
                splMain.Orientation = Orientation.Horizontal
                splMain.Panel2Collapsed = False
        End Select
        splMain.Panel2.BackColor = HtmlColor.Effective(schnellTab.BackColor, Color.Black)
        splMain.Panel2.Controls.Add(BuildRaster(schnellTab))
    End Sub

    ''' <summary>
    ''' Removes and disposes children one at a time. Disposing a panel body also disposes the fonts
    ''' attached through its Disposed handlers.
    ''' </summary>
    Private Shared Sub LeereControls(c As Control)
        While c.Controls.Count > 0
            Dim child As Control = c.Controls(0)
            c.Controls.RemoveAt(0)
            child.Dispose()
        End While
    End Sub

    ''' <summary>
    ''' Rows and columns get equal percentages; for example, 5 columns get 20% each, and 8 rows get
    ''' 12.5% each.
    ''' </summary>
    Private Function BuildRaster(t As SpTab) As TableLayoutPanel
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = t.Spalten, .RowCount = t.Zeilen,
            .BackColor = HtmlColor.Effective(t.BackColor, Color.Black),
            .Padding = New Padding(2)}
        For i As Integer = 1 To t.Spalten
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / t.Spalten))
        Next
        For i As Integer = 1 To t.Zeilen
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / t.Zeilen))
        Next

        Dim kollidierend As List(Of SpPanel) = Nothing
        Dim ueberhang As List(Of SpPanel) = Nothing
        ' Belegung returns a grid indexed from 1 by row and column and fills both lists. Contains
        ' is called on them below, so the call must leave them non-null.
        Dim belegung As SpPanel(,) = _model.Belegung(t, kollidierend, ueberhang)

        For r As Integer = 1 To t.Zeilen
            For c As Integer = 1 To t.Spalten
                ' Every cell covered by a spanning panel holds that panel. Only its own anchor
                ' cell adds a control, and the span then covers the other cells.
                Dim p As SpPanel = belegung(r, c)
                If p Is Nothing Then
                    ' The model counts from 1, while the TableLayoutPanel counts columns and rows
                    ' from 0.
                    tlp.Controls.Add(BuildLeereZelle(t.Nummer, r, c), c - 1, r - 1)
                ElseIf p.Zeile = r AndAlso p.Spalte = c Then
                    Dim ctrl As Control = BuildPanel(p,
                        kollidierend.Contains(p) OrElse ueberhang.Contains(p))
                    tlp.Controls.Add(ctrl, c - 1, r - 1)
                    ' Spans are clipped at the grid edge. A panel in column 4 with ColSpan 3 in a
                    ' 5-column tab gets Min(3, 5 − 4 + 1) = 2.
                    tlp.SetColumnSpan(ctrl, Math.Min(p.ColSpan(), t.Spalten - c + 1))
                    tlp.SetRowSpan(ctrl, Math.Min(p.RowSpan(), t.Zeilen - r + 1))
                End If
            Next
        Next
        Return tlp
    End Function

    ''' <summary>
    ''' An empty cell is a flat button that is a click and drop target. It has no MouseDown handler,
    ''' so a drag never starts from it.
    ''' </summary>
    Private Function BuildLeereZelle(tab As String, zeile As Integer, spalte As Integer) As Control
        Dim btn As New Button With {
            .Dock = DockStyle.Fill, .Margin = New Padding(1), .Text = "",
            .Tag = New ZellPos(tab, zeile, spalte),
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(40, 40, 40),
            .UseVisualStyleBackColor = False}
        btn.FlatAppearance.BorderColor = Color.FromArgb(70, 70, 70)
        AddHandler btn.Click, AddressOf Zelle_Click
        AddHandler btn.DragEnter, AddressOf Zelle_DragEnter
        AddHandler btn.DragDrop, AddressOf Zelle_DragDrop
        btn.AllowDrop = True
        Return btn
    End Function
    ''' <summary>
    ''' Resolve yields the display values (caption, colours, status, kind). The body's ZellPos tag
    ''' lets PosOf find the cell from any child.
    ''' </summary>
    Private Function BuildPanel(p As SpPanel, fehlerhaft As Boolean) As Control
        Dim pa As PanelAnzeige = _model.Resolve(p)
        Dim body As New Panel With {
            .Dock = DockStyle.Fill, .Margin = New Padding(1),
            .BorderStyle = BorderStyle.FixedSingle, .BackColor = pa.FeldBack,
            .Tag = New ZellPos(p.Tab, p.Zeile, p.Spalte), .AllowDrop = True}

        Dim fontName As New Drawing.Font("Arial", SchriftGroesse(BaseNameSize, p.FontScaleText), FontStyle.Bold)
        Dim fontStat As New Drawing.Font("Arial", SchriftGroesse(BaseStatusSize, p.FontScaleStatus), FontStyle.Bold)
        ' A label does not dispose its font, so the fonts go with the body.
        AddHandler body.Disposed, Sub() fontName.Dispose()
        AddHandler body.Disposed, Sub() fontStat.Dispose()

        Select Case pa.Art
            Case PanelArt.Melder, PanelArt.Fahrzeug
                Dim lblName As New Label With {
                    .Dock = DockStyle.Fill, .Font = fontName, .Text = pa.Beschriftung,
                    .BackColor = pa.FeldBack, .ForeColor = pa.FeldFore,
                    .TextAlign = AusrichtungOf(p), .AutoEllipsis = True,
                    .Padding = New Padding(4, 0, 6, 0)}

                Dim sw As Integer
                If pa.Art = PanelArt.Melder Then
                    ' Breite des Statusfelds
                    sw = TextRenderer.MeasureText("VV", fontStat).Width + 5
                    If pa.StatusKuerzel.Length > 1 Then sw = Math.Max(sw, TextRenderer.MeasureText(pa.StatusKuerzel, fontStat).Width + 5)
                Else
                    sw = TextRenderer.MeasureText("XW", fontStat).Width + 1
                End If
                Dim lblStat As New Label With {
                    .Dock = DockStyle.Left, .Width = sw, .Font = fontStat,
                    .Text = pa.StatusKuerzel, .BackColor = pa.StatusBack,
                    .ForeColor = pa.StatusFore, .TextAlign = ContentAlignment.MiddleCenter}


                ' The fill label is added before the left-docked status label, so the status field
                ' is docked first and the name takes the remaining width.
                body.Controls.Add(lblName)
                body.Controls.Add(lblStat)
                VerdrahteZelle(lblName)
                VerdrahteZelle(lblStat)

            Case PanelArt.Sirene
                ' Sirens use their own fonts from the smaller siren bases; like the others, they
                ' are disposed together with the body.
                Dim sf As New Drawing.Font("Arial", SchriftGroesse(BaseSirenNameSize, p.FontScaleText), FontStyle.Bold)
                Dim ss As New Drawing.Font("Arial", SchriftGroesse(BaseSirenStatusSize, p.FontScaleStatus), FontStyle.Regular)
                AddHandler body.Disposed, Sub() sf.Dispose()
                AddHandler body.Disposed, Sub() ss.Dispose()
                Dim mitte As New Panel With {.Dock = DockStyle.Fill, .BackColor = pa.FeldBack}
                ' A fixed 18-pixel strip at the bottom of the middle area shows the siren status.
                Dim lblSt As New Label With {
                    .Dock = DockStyle.Bottom, .Height = 18, .Font = ss, .Text = pa.SirenenStatus,
                    .BackColor = Drawing.Color.FromArgb(0, 190, 0), .ForeColor = Drawing.Color.Blue,
                    .TextAlign = ContentAlignment.MiddleCenter}
                Dim lblName As New Label With {
                    .Dock = DockStyle.Fill, .Font = sf, .Text = pa.Beschriftung,
                    .BackColor = pa.FeldBack, .ForeColor = pa.FeldFore,
                    .TextAlign = AusrichtungOf(p), .AutoEllipsis = True}
                mitte.Controls.Add(lblName) : mitte.Controls.Add(lblSt)

                ' A 44-pixel strip on the left is painted by SirenenIcon_Paint.
                Dim pic As New Panel With {.Dock = DockStyle.Left, .Width = 44, .BackColor = pa.FeldBack}
                AddHandler pic.Paint, AddressOf SirenenIcon_Paint

                body.Controls.Add(mitte) : body.Controls.Add(pic)
                ' Every child, including the icon strip, gets the cell wiring, so clicks and drags
                ' on any part reach the same cell.
                VerdrahteZelle(lblName) : VerdrahteZelle(lblSt) : VerdrahteZelle(pic)

            Case Else
                Dim lblName As New Label With {
                    .Dock = DockStyle.Fill, .Font = fontName, .Text = pa.Beschriftung,
                    .BackColor = pa.FeldBack, .ForeColor = pa.FeldFore,
                    .TextAlign = AusrichtungOf(p), .AutoEllipsis = True,
                    .Padding = New Padding(4, 0, 6, 0)}
                body.Controls.Add(lblName)
                VerdrahteZelle(lblName)
        End Select

        If fehlerhaft Then
            ' Drop the fixed border so only the 3-pixel red frame shows. The inset of 1 and the
            ' size minus 3 keep the pen's width inside the body, and the padding of 3 keeps the
            ' docked children off the frame.
            body.BorderStyle = BorderStyle.None
            body.Padding = New Padding(3)
            AddHandler body.Paint,
                Sub(s, e)
                    Using pen As New Pen(Color.Red, 3)
                        e.Graphics.DrawRectangle(pen, 1, 1, body.Width - 3, body.Height - 3)
                    End Using
                End Sub
        End If
        ' The body is wired last, so clicks on its padding or border area also open the dialog.
        VerdrahteZelle(body)
        Return body
    End Function

    ''' <summary>
    ''' Sirenensymbol: weißer Kreis mit dickem grünem Rand.
    ''' </summary>
    Private Shared Sub SirenenIcon_Paint(sender As Object, e As PaintEventArgs)
        Dim host As Control = DirectCast(sender, Control)
        ' The circle is the smaller side minus 8, but at least 8, and is centred. For a 44×60
        ' strip, size = 36, x = (44 − 36) \ 2 = 4 and y = (60 − 36) \ 2 = 12.
        Dim size As Integer = Math.Max(8, Math.Min(host.Width, host.Height) - 8)
        Dim x As Integer = (host.Width - size) \ 2
        Dim y As Integer = (host.Height - size) \ 2

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using weiss As New SolidBrush(Color.White)
            e.Graphics.FillEllipse(weiss, x, y, size, size)
        End Using
        ' The 3-pixel pen is centred on the ellipse outline, so part of the green ring lies over
        ' the white fill.
        Using gruen As New Pen(Color.FromArgb(0, 140, 0), 3)
            e.Graphics.DrawEllipse(gruen, x, y, size, size)
        End Using
    End Sub

    ''' <summary>
    ''' Jedes Element bekommt dieselbe Verdrahtung, denn ein Klick kann ebenso
    ''' auf ein Kindelement treffen.
    ''' </summary>
    Private Sub VerdrahteZelle(c As Control)
        AddHandler c.Click, AddressOf Zelle_Click
        AddHandler c.MouseDown, AddressOf Zelle_MouseDown
        AddHandler c.MouseMove, AddressOf Zelle_MouseMove
        AddHandler c.MouseUp, AddressOf Zelle_MouseUp
        AddHandler c.DragEnter, AddressOf Zelle_DragEnter
        AddHandler c.DragDrop, AddressOf Zelle_DragDrop
        ' AllowDrop is set on each child too; otherwise a drop on a label would be refused even
        ' though its cell accepts it.
        c.AllowDrop = True
    End Sub

    Private Shared Function SchriftGroesse(basis As Single, prozent As Integer) As Single
        ' The percentage scales the base size, clamped to 5–40. For example, 13 at 150% gives
        ' 19.5, and 10.5 at 40% gives 4.2, which is raised to 5.
        Dim s As Single = basis * prozent / 100.0F
        If s < 5 Then s = 5
        If s > 40 Then s = 40
        Return s
    End Function

    Private Shared Function AusrichtungOf(p As SpPanel) As ContentAlignment
        ' Only the exact values "L" and "R" change the alignment; any other value centres the
        ' text.
        Select Case p.Ausrichtung()
            Case "L" : Return ContentAlignment.MiddleLeft
            Case "R" : Return ContentAlignment.MiddleRight
            Case Else : Return ContentAlignment.MiddleCenter
        End Select
    End Function

    ''' <summary>
    ''' Walks up the parent chain until a ZellPos tag is found; a label inside the siren's middle
    ''' panel reaches the body after two steps. It returns Nothing outside any cell.
    ''' </summary>
    Private Shared Function PosOf(c As Control) As ZellPos
        Dim x As Control = c
        While x IsNot Nothing
            Dim z As ZellPos = TryCast(x.Tag, ZellPos)
            If z IsNot Nothing Then Return z
            x = x.Parent
        End While
        Return Nothing
    End Function

#End Region

#Region "Zell-Interaktion"

    Private Sub Zelle_Click(sender As Object, e As EventArgs)
        Dim ort As ZellPos = PosOf(DirectCast(sender, Control))
        If ort Is Nothing Then Exit Sub

        ' The dialog edits a copy, so Cancel leaves the model unchanged; on OK the copy is added,
        ' copied back, or the original is removed.
        Dim vorhanden As SpPanel = _model.PanelAt(ort.Tab, ort.Zeile, ort.Spalte)
        Dim neu As Boolean = (vorhanden Is Nothing)
        Dim arbeit As SpPanel
        If neu Then
            arbeit = New SpPanel With {.Tab = ort.Tab, .Zeile = ort.Zeile, .Spalte = ort.Spalte}
        Else
            arbeit = vorhanden.Clone()
        End If

        Using dlg As New dlgPanelBearbeiten(_model, arbeit, neu)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            If dlg.Geloescht Then
                ' Deleting an unsaved new panel changes nothing, because it was never added to the
                ' model.
                If vorhanden IsNot Nothing Then _model.Panels.Remove(vorhanden)
            ElseIf neu Then
                _model.Panels.Add(arbeit)
            Else
                ' Copying back into the existing object keeps its identity in _model.Panels.
                Uebernehmen(arbeit, vorhanden)
            End If
        End Using

        ' Both grids are redrawn, because the edited cell may belong to tab "0".
        RenderAktuelleSeite()
        RenderSchnellauswahl()
        ' The side panel counts the tab's panels.
        LadeTabEigenschaften()
    End Sub

    ' Drag & Drop = Panels innerhalb eines Tabs verschieben/tauschen.

    Private Sub Zelle_MouseDown(sender As Object, e As MouseEventArgs)
        _dragQuelle = Nothing
        ' Only a left press on an occupied cell arms a drag.
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim ort As ZellPos = PosOf(DirectCast(sender, Control))
        If ort IsNot Nothing AndAlso _model.PanelAt(ort.Tab, ort.Zeile, ort.Spalte) IsNot Nothing Then
            _dragQuelle = ort
            _dragStart = e.Location
        End If
    End Sub

    Private Sub Zelle_MouseMove(sender As Object, e As MouseEventArgs)
        ' The drag starts only once the mouse has moved at least the system drag distance with the
        ' left button held.
        If _dragQuelle Is Nothing OrElse (e.Button And MouseButtons.Left) = 0 Then Exit Sub
        If Math.Abs(e.X - _dragStart.X) < SystemInformation.DragSize.Width AndAlso
           Math.Abs(e.Y - _dragStart.Y) < SystemInformation.DragSize.Height Then Exit Sub
        Dim quelle As ZellPos = _dragQuelle
        ' The source is cleared before DoDragDrop, which blocks until the drop finishes, so later
        ' moves of the same press cannot start a second drag.
        _dragQuelle = Nothing
        ' The ZellPos object itself is the drag data; Zelle_DragEnter accepts only data of that
        ' type.
        DirectCast(sender, Control).DoDragDrop(quelle, DragDropEffects.Move)
    End Sub

    Private Sub Zelle_MouseUp(sender As Object, e As MouseEventArgs)
        _dragQuelle = Nothing
    End Sub

    Private Sub Zelle_DragEnter(sender As Object, e As DragEventArgs)
        ' For any other data the effect stays None, and the drop is refused.
        If e.Data.GetDataPresent(GetType(ZellPos)) Then e.Effect = DragDropEffects.Move
    End Sub

    Private Sub Zelle_DragDrop(sender As Object, e As DragEventArgs)
        Dim ziel As ZellPos = PosOf(DirectCast(sender, Control))
        Dim quelle As ZellPos = DirectCast(e.Data.GetData(GetType(ZellPos)), ZellPos)
        If ziel Is Nothing OrElse quelle Is Nothing Then Exit Sub
        ' Drops onto another tab are ignored, and so are drops onto the same cell.
        If Not String.Equals(quelle.Tab, ziel.Tab, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If quelle.Zeile = ziel.Zeile AndAlso quelle.Spalte = ziel.Spalte Then Exit Sub

        Dim panel As SpPanel = _model.PanelAt(quelle.Tab, quelle.Zeile, quelle.Spalte)
        If panel Is Nothing Then Exit Sub
        ' The target panel is looked up before the source panel moves; otherwise PanelAt would
        ' find the moved panel there.
        Dim zielPanel As SpPanel = _model.PanelAt(ziel.Tab, ziel.Zeile, ziel.Spalte)
        ' Source and target swap places. A panel at (2,3) dropped onto an occupied (5,1) moves to
        ' (5,1), and the other panel moves to (2,3). An empty target only receives the panel.
        panel.Zeile = ziel.Zeile
        panel.Spalte = ziel.Spalte
        If zielPanel IsNot Nothing Then
            zielPanel.Zeile = quelle.Zeile
            zielPanel.Spalte = quelle.Spalte
        End If
        ' No side-panel refresh is needed, because moving within a tab does not change its panel
        ' count.
        RenderAktuelleSeite()
        RenderSchnellauswahl()
    End Sub

#End Region

#Region "Seitenpanel: Tab-Eigenschaften"

    ' Über die Nummer abgeleitet (und nicht über den Index der TabPage).

    Private Function AktuelleTabNummer() As String
        ' Returns "" when no page is selected, so BuildTabs then matches no page.
        Dim t As SpTab = AktuellerTab()
        Return If(t IsNot Nothing, t.Nummer, "")
    End Function

    Private Function AktuellerTab() As SpTab
        Return If(tcTabs.SelectedTab Is Nothing, Nothing, TryCast(tcTabs.SelectedTab.Tag, SpTab))
    End Function

    Private Sub LadeTabEigenschaften()
        Dim t As SpTab = AktuellerTab()
        ' With no tab selected, only the ID and name are cleared; the number inputs and the colour
        ' keep their last values.
        If t Is Nothing Then
            lblNummer.Text = "" : txtTabName.Text = ""
            Exit Sub
        End If
        lblNummer.Text = t.Nummer
        txtTabName.Text = t.Name
        numSpalten.Value = t.Spalten
        numZeilen.Value = t.Zeilen
        chkTabBack.Checked = t.BackColor.HasValue
        btnTabBack.Enabled = chkTabBack.Checked
        ' A tab without its own colour sets the button back to the default, so no other tab's
        ' colour is kept.
        btnTabBack.BackColor = HtmlColor.Effective(t.BackColor, SystemColors.Control)
        ' The count uses the tab number, the same key used for removal in TabEntfernen.
        Dim anz As Integer = _model.PanelsOfTab(t.Nummer).Count
        lblInfo.Text = String.Format("{0} Panels in diesem Tab.", anz) &
            vbCrLf & vbCrLf &
            "Zelle anklicken = Panel anlegen/bearbeiten." & vbCrLf &
            "Panel ziehen = innerhalb des Tabs verschieben/tauschen." & vbCrLf & vbCrLf &
            "Rot umrandet = Spannweiten-Kollision oder Überhang." & vbCrLf & vbCrLf &
            "Der Schnellauswahl-Tab '0' wird unten bzw. rechts angezeigt (Name u/r/h/v)."
    End Sub

    ''' <summary>
    ''' Writes the side-panel values into the selected tab, then rebuilds everything so the page
    ''' caption and grid size follow; the selection is restored by number.
    ''' </summary>
    Private Sub TabEigenschaftenUebernehmen(sender As Object, e As EventArgs)
        Dim t As SpTab = AktuellerTab()
        If t Is Nothing Then Exit Sub
        t.Name = txtTabName.Text.Trim()
        t.Spalten = CInt(numSpalten.Value)
        t.Zeilen = CInt(numZeilen.Value)
        ' New Color? makes both branches nullable, so an unchecked box stores null instead of an
        ' empty Color value.
        t.BackColor = If(chkTabBack.Checked, New Color?(btnTabBack.BackColor), Nothing)
        BuildTabs()
    End Sub

    Private Sub TabHinzufuegen(sender As Object, e As EventArgs)
        ' InputBox returns an empty string on Cancel; after Trim, that ends the method here.
        Dim nr As String = InputBox("Tab-ID (z.B. GN, SIR, RDP; '0' = Schnellauswahl):",
                                    "Tab hinzufügen").Trim()
        If nr = "" Then Exit Sub
        If _model.TabByNummer(nr) IsNot Nothing Then
            MessageBox.Show("Diese Tab-ID existiert bereits.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' A new tab starts with 5 columns and 8 rows. For "0" no page is created, and the
        ' quick-select area appears instead.
        _model.Tabs.Add(New SpTab With {.Nummer = nr, .Name = nr, .Spalten = 5, .Zeilen = 8})
        BuildTabs()
        ' Den neuen Tab aktivieren (über die Nummer finden, nicht über den Index):
        For i As Integer = 0 To tcTabs.TabPages.Count - 1
            Dim t As SpTab = TryCast(tcTabs.TabPages(i).Tag, SpTab)
            ' The plain comparison is enough here, because nr is the exact number just added.
            If t IsNot Nothing AndAlso t.Nummer = nr Then
                tcTabs.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the selected page's tab can be removed, so tab "0" cannot be removed from here.
    ''' </summary>
    Private Sub TabEntfernen(sender As Object, e As EventArgs)
        Dim t As SpTab = AktuellerTab()
        If t Is Nothing Then Exit Sub

        Dim anz As Integer = _model.PanelsOfTab(t.Nummer).Count
        If MessageBox.Show(String.Format(
                "Tab '{0}' [{1}] und {2} zugehörige Panels löschen?", t.Name, t.Nummer, anz),
                "Tab entfernen", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' The tab's panels are removed first, matched by number ignoring case; then the tab itself
        ' is removed.
        _model.Panels.RemoveAll(Function(p) String.Equals(p.Tab, t.Nummer, StringComparison.OrdinalIgnoreCase))
        _model.Tabs.Remove(t)
        BuildTabs()
    End Sub

    ''' <summary>
    ''' Copies the content fields from the dialog's copy. Tab, Zeile and Spalte are not copied, so
    ''' the panel keeps its place in the grid.
    ''' </summary>
    Private Shared Sub Uebernehmen(quelle As SpPanel, ziel As SpPanel)
        ziel.ISSI = quelle.ISSI
        ziel.Text = quelle.Text
        ziel.Link = quelle.Link
        ziel.FontScaleText = quelle.FontScaleText
        ziel.FontScaleStatus = quelle.FontScaleStatus
        ziel.ForeColor = quelle.ForeColor
        ziel.BackColor = quelle.BackColor
        ziel.Optionen = quelle.Optionen
        ' A new list is built, so the edited copy and the model panel do not share one list.
        ziel.ZusatzIssis = New List(Of String)(quelle.ZusatzIssis)
    End Sub

#End Region
End Class
