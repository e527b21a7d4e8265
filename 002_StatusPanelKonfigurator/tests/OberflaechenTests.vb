''' <summary>
''' Exercises the editor pages and the main form against a model loaded from a fresh temp folder
''' built by KonfigOrdner. Each page test builds a page through Geladen, finds its single grid or
''' list with Alle, edits cells or rows, calls ApplyToModel and then inspects the same KonfigModell
''' it passed in. The designer and main-form tests show a real Form, because RotePixel reads from
''' the screen and layout only happens once controls are shown.
''' </summary>
Public Class OberflaechenTests

    ''' <summary>
    ''' SetModel must come before RefreshFromModel so the refresh has a model to read; the tests
    ''' later inspect the same m, so edits applied by the page are expected to land in that
    ''' instance.
    ''' </summary>
    Private Shared Function Geladen(Of T As {Control, IEditor, New})(m As KonfigModell) As T
        Dim seite As New T()
        seite.SetModel(m)
        seite.RefreshFromModel()
        Return seite
    End Function

    ''' <summary>
    ''' Skips the grid's blank new-row placeholder, so the array holds only real data rows in
    ''' display order.
    ''' </summary>
    Private Shared Function Zellen(grid As DataGridView, spalte As Integer) As String()
        Return grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).
            Select(Function(r) CStr(r.Cells(spalte).Value)).ToArray()
    End Function

    ' Reads the pixels from the screen: under Mono, DrawToBitmap paints no child controls.
    Private Shared Function RotePixel(c As Control) As Integer
        ' Lets pending paint messages run so the screen shows the current layout before it is
        ' copied.
        Application.DoEvents()
        Using bild As New Bitmap(c.Width, c.Height), g = Graphics.FromImage(bild)
            ' Copies the control's on-screen area, which only gives useful pixels while the
            ' control is shown and not covered.
            g.CopyFromScreen(c.PointToScreen(Point.Empty), Point.Empty, c.Size)
            ' Only the middle row of pixels is scanned, e.g. a 100 px wide control gives a count
            ' from 0 to 100 of exactly red pixels.
            Return Enumerable.Range(0, c.Width).Count(Function(x) bild.GetPixel(x, c.Height \ 2).ToArgb() = Color.Red.ToArgb())
        End Using
    End Function

    <Fact>
    Sub Designer_zeichnet_Fahrzeug_mit_Statusfeld_und_Tab_0_als_Schnellauswahl()
        Dim m = CsvIO.Load(KonfigOrdner())
        ' Tab "1" has 4 columns: "B" spans into the lower cell of "A", "C" past the border.
        m.Panels.Add(New SpPanel With {.Tab = "1", .Zeile = 1, .Spalte = 3, .Text = "A", .Optionen = "Z2"})
        m.Panels.Add(New SpPanel With {.Tab = "1", .Zeile = 2, .Spalte = 2, .Text = "B", .Optionen = "S2"})
        m.Panels.Add(New SpPanel With {.Tab = "1", .Zeile = 3, .Spalte = 4, .Text = "C", .Optionen = "S2"})
        ' The form is shown because RotePixel copies from the screen and layout only happens on
        ' visible controls.
        Using f As New Form With {.Size = New Size(800, 600)}, d = Geladen(Of ucPanelDesigner)(m)
            d.Dock = DockStyle.Fill
            f.Controls.Add(d)
            f.Show()
            Dim tcTabs = Alle(Of TabControl)(d).Single()
            ' Tab "R/1" from the file is expected to appear as "R-1", and quick-selection tab "0"
            ' gets no page of its own here.
            Assert.Equal({"Wache [1]", "Rest [R-1]"}, tcTabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))

            Dim raster = Alle(Of TableLayoutPanel)(tcTabs.TabPages(0)).Single()
            ' Column and row indices are zero-based, so cell (0,0) is the panel at Zeile 1, Spalte
            ' 1, the ISSI 1001 row whose options give it a span of 2.
            Dim fahrzeug = raster.GetControlFromPosition(0, 0)
            Assert.Equal(2, raster.GetColumnSpan(fahrzeug))
            Dim status = fahrzeug.Controls.Cast(Of Label).Single(Function(l) l.Dock = DockStyle.Left)
            Assert.Equal("3", status.Text)
            Assert.Equal(Color.Yellow.ToArgb(), status.BackColor.ToArgb())
            Assert.Contains(fahrzeug.Controls.Cast(Of Label), Function(l) l.Text = "HLF 1")
            ' A valid panel shows no red, while B at Spalte 2/Zeile 2 = (1,1) and C at Spalte
            ' 4/Zeile 3 = (3,2) are expected to be marked red.
            Assert.Equal(0, RotePixel(fahrzeug))
            Assert.NotEqual(0, RotePixel(raster.GetControlFromPosition(1, 1)))
            Assert.NotEqual(0, RotePixel(raster.GetControlFromPosition(3, 2)))

            ' The quick-selection tab sits in Panel2 below the grid, and its panel is expected to
            ' show "RTW 3", the ISSI file entry 01003.
            Dim split = Alle(Of SplitContainer)(d).Single()
            Assert.False(split.Panel2Collapsed)
            Assert.Equal(Orientation.Horizontal, split.Orientation)
            Assert.Contains(Alle(Of Label)(split.Panel2), Function(l) l.Text = "RTW 3")
        End Using
    End Sub

    <Fact>
    Sub Validierung_listet_die_Befunde_oder_meldet_nichts()
        Dim m As New KonfigModell
        ' One tab and no panels is expected to produce exactly the single "no findings" line.
        m.Tabs.Add(New SpTab With {.Nummer = "0"})
        Using v = Geladen(Of ucValidierung)(m)
            Dim liste = Alle(Of ListView)(v).Single()
            Assert.Equal({"Keine Befunde - nichts zu melden."}, liste.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))

            ' A duplicate tab ID and a panel on an unknown tab are expected in this order, tab
            ' findings first, with errors drawn in red.
            m.Tabs.Add(New SpTab With {.Nummer = "0"})
            m.Panels.Add(New SpPanel With {.Tab = "7", .Zeile = 1, .Spalte = 1, .Text = "Weg"})
            v.RefreshFromModel()
            Assert.Equal({"FEHLER: Tab-ID '0' ist mehrfach vergeben.", "FEHLER: Panel 'Weg' verweist auf unbekannten Tab '7'."},
                         liste.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Equal(Color.Red, liste.Items(0).ForeColor)
        End Using
    End Sub

    <Fact>
    Sub Tabs_Seite_uebernimmt_Aenderungen_und_Zeilen()
        Dim m = CsvIO.Load(KonfigOrdner())
        Using e = Geladen(Of ucTabsEditor)(m)
            Dim grid = Alle(Of DataGridView)(e).Single()
            ' Rows keep file order, with "R/1" shown as "R-1".
            Assert.Equal({"1", "0", "R-1"}, Zellen(grid, 0))
            ' A column count of 0 is expected to come back as 1, and 99 rows as 30, per the
            ' assertions below.
            grid.Rows(0).Cells(1).Value = "0"
            grid.Rows(0).Cells(3).Value = "Halle"
            grid.Rows(0).Cells(4).Value = "#FF8000"
            grid.Rows.RemoveAt(2)
            grid.Rows.Add("N", "2", "99", "Neu", "")
            ' A row with an empty number is expected to be dropped, leaving three tabs.
            grid.Rows.Add("", "2", "2", "ohne Nummer", "")
            Dim tab1 = m.Tabs(0)

            e.ApplyToModel()

            ' The edited first row must update the existing SpTab object rather than replace it.
            Assert.Same(tab1, m.Tabs(0))
            Assert.Equal({"1", "0", "N"}, m.Tabs.Select(Function(t) t.Nummer))
            Assert.Equal({"Halle", "1", "#FF8000"}, {tab1.Name, tab1.Spalten.ToString(), HtmlColor.ToHex(tab1.BackColor)})
            Assert.Equal({2, 30}, {m.Tabs(2).Spalten, m.Tabs(2).Zeilen})
            Assert.Null(m.Tabs(2).BackColor)
        End Using
    End Sub

    <Fact>
    Sub Panels_Seite_zeigt_alle_Panels_und_verschiebt_sie()
        Dim m = CsvIO.Load(KonfigOrdner())
        ' A panel on an unknown tab "X" must still be listed, and it can then be moved by editing
        ' its cells.
        m.Panels(3).Tab = "X"
        Using e = Geladen(Of ucPanelsEditor)(m)
            Dim grid = Alle(Of DataGridView)(e).Single()
            Assert.Equal({"1", "1", "1", "X", "0"}, Zellen(grid, 2))
            ' The grid shows the newline as the two characters \n, and ApplyToModel turns it back
            ' into vbCrLf.
            Assert.Equal("Frei\nText", grid.Rows(3).Cells(1).Value)
            Dim verloren = m.Panels(3)
            grid.Rows(3).Cells(2).Value = "R-1"
            grid.Rows(3).Cells(3).Value = "2"
            grid.Rows(3).Cells(4).Value = "5"
            ' Removing row 2 deletes the 3001 panel at (1,3,1), and the added 2001 row with empty
            ' font scales is expected to default to 100, keeping the count at 5.
            grid.Rows.RemoveAt(2)
            grid.Rows.Add("2001", "Neu", "1", "3", "3", "", "", "", "", "", "", "")

            e.ApplyToModel()

            Assert.Same(verloren, m.PanelAt("R-1", 2, 5))
            Assert.Equal({100, 100}, {m.PanelAt("1", 3, 3).FontScaleText, m.PanelAt("1", 3, 3).FontScaleStatus})
            Assert.Equal("Frei" & vbCrLf & "Text", verloren.Text)
            Assert.Equal(5, m.Panels.Count)
            Assert.Null(m.PanelAt("1", 3, 1))
            ' The untouched tab-0 panel keeps extra ISSIs 1003 and 12 from its file row.
            Assert.Equal({"1003", "12"}, m.PanelAt("0", 1, 1).ZusatzIssis)
        End Using
    End Sub

    <Fact>
    Sub StatusTexte_Seite_aendert_Kuerzel_und_Farben()
        Dim m = CsvIO.Load(KonfigOrdner())
        Using e = Geladen(Of ucStatusTexteEditor)(m)
            Dim grid = Alle(Of DataGridView)(e).Single()
            ' Codes are expected as four uppercase hex digits: "3" becomes "0003" and "800a"
            ' becomes "800A".
            Assert.Equal({"8005", "0003", "800A"}, Zellen(grid, 0))
            ' Column 3 holds the short code and column 6 the background color.
            grid.Rows(0).Cells(3).Value = "X"
            grid.Rows(0).Cells(6).Value = "#123456"
            grid.Rows.RemoveAt(2)

            e.ApplyToModel()

            Assert.Equal("X", m.StatusKuerzel("8005"))
            Dim back As Color, fore As Color
            m.StatusFarben("8005", back, fore)
            Assert.Equal(Color.FromArgb(&H12, &H34, &H56).ToArgb(), back.ToArgb())
            Assert.Null(m.StatusTextByHex("800A"))
            Assert.Equal(2, m.StatusTexte.Count)
        End Using
    End Sub

    <Fact>
    Sub Hauptfenster_laedt_beim_Start_und_gibt_Seitenwechsel_an_die_Vorschau_weiter()
        Dim ordner = KonfigOrdner()
        Dim vorher = Environment.CurrentDirectory
        ' frmMain loads from the current directory at start, so the directory is switched here and
        ' restored in Finally for later tests.
        Environment.CurrentDirectory = ordner
        Try
            Using f As New frmMain()
                f.Show()
                Assert.EndsWith(ordner, f.Text)
                Dim tcMain = Alle(Of TabControl)(f)(0)
                Dim split = Alle(Of SplitContainer)(tcMain.TabPages(0)).Single()
                Assert.Equal(Orientation.Horizontal, split.Orientation)

                ' Tab "0" renamed to "r" on the Tabs page moves the quick selection to the right.
                tcMain.SelectedIndex = 2
                Dim grid = Alle(Of DataGridView)(tcMain.TabPages(2)).Single()
                grid.Rows(1).Cells(3).Value = "r"
                ' Switching back to the preview page applies the Tabs edit, so the quick-selection
                ' layout is expected to turn vertical.
                tcMain.SelectedIndex = 0
                Assert.Equal(Orientation.Vertical, split.Orientation)
            End Using
        Finally
            Environment.CurrentDirectory = vorher
        End Try
    End Sub

End Class
