''' <summary>
''' Checks that CsvIO loads all seven files of the folder from KonfigOrdner and writes the edited
''' ones back in the CSV's own format. The load test covers clamped tab sizes, cleaned tab IDs,
''' panel text, font scales and extra ISSIs, the status texts, and the master-data maps IssiMap,
''' TmeMap, TaByWert and TseMap. The save test puts a line break, semicolons and a translucent
''' colour into the model, then checks the written lines, which files get a .bak, and a reload.
''' </summary>
Public Class CsvIOTests

    <Fact>
    Sub Load_liest_alle_sieben_Dateien()
        Dim m = CsvIO.Load(KonfigOrdner())

        ' Sizes are clamped to 1..25 / 1..30, '/' and '#' in IDs become '-'.
        Assert.Equal({"1", "0", "R-1"}, m.Tabs.Select(Function(t) t.Nummer))
        Assert.Equal({25, 30}, {m.Tabs(2).Spalten, m.Tabs(2).Zeilen})
        Assert.Equal(5, m.Panels.Count)
        Dim frei = m.Panels(3)
        ' The "\n" in the CSV becomes CRLF in the model.
        Assert.Equal("Frei" & vbCrLf & "Text", frei.Text)
        ' Font scales are bounded: a value below 10 gives 100 and one above 800 is capped at 800.
        Assert.Equal({100, 800}, {frei.FontScaleText, frei.FontScaleStatus})
        Assert.Equal(150, m.Panels(1).FontScaleText)
        Assert.Equal({"1003", "12"}, m.Panels(4).ZusatzIssis)

        ' Status texts keep file order.
        Assert.Equal({"8005", "0003", "800A"}, m.StatusTexte.Select(Function(s) s.Hex))
        Assert.Equal({"Anfahrt", "Frei", "Am Ziel"}, m.StatusTexte.Select(Function(s) s.Klartext))
        Assert.Equal({False, False, True}, m.StatusTexte.Select(Function(s) s.Permanent))
        Assert.Equal({"3", "F", ""}, m.StatusTexte.Select(Function(s) s.FmsKuerzel))
        Assert.Equal(Color.Lime.ToArgb(), m.StatusTexte(1).BackColor.Value.ToArgb())

        ' The map is keyed by "1003" but holds the entry with Issi "01003".
        Assert.Equal("01003", m.IssiMap("1003").Issi)
        Assert.Equal(New Date(2026, 12, 1, 12, 0, 0), m.IssiMap("1003").StatusZeit)
        Assert.Equal("8006", m.IssiMap("1002").StatusHex)
        Assert.Equal(15, m.TmeMap("2001").TaStatus)
        ' TA status 15 from the TME entry maps through TaByWert to the short text "B".
        Assert.Equal("B", m.TaByWert(15).TextKurz)
        Assert.Equal("Sirene Markt", m.TseMap("3001").Name)
    End Sub

    <Fact>
    Sub Save_schreibt_Zeilenumbruch_Semikolon_und_Abschluss_wie_die_CSV()
        Dim ordner = KonfigOrdner()
        Dim m = CsvIO.Load(ordner)
        ' Both the line break and the ';' must survive the write without breaking the line's
        ' columns.
        m.Panels(3).Text = "A" & vbCrLf & "B;C"
        m.StatusTexte(0).Antworttext = "Ja;Nein"
        m.StatusTexte(0).BackColor = Color.FromArgb(&H80, 255, 255, 0)

        CsvIO.Save(m)

        Dim zeilen = File.ReadAllLines(Path.Combine(ordner, CsvIO.FILE_PANELS), CsvIO.Enc)
        Assert.Equal(CsvIO.HEADER_PANELS, zeilen(0))
        ' Grouped by tab, then row and column; 100 % is written empty; no extra ISSIs end with ';'.
        Assert.Equal("1001;;1;1;1;;;;;;S2;", zeilen(1))
        ' The line break is written as \n and the ';' as ','; the 800 % scale and both colours are
        ' kept.
        Assert.Equal(";A\nB,C;1;1;4;$T0;;800;#FFFFFF;#0000FF;AR;", zeilen(2))
        ' The extra ISSIs 1003 and 12 fill the trailing fields, one per column.
        Assert.Equal("1002;;0;1;1;;;;;;;1003;12", zeilen(5))
        Assert.Contains("0003;0;Frei;F;Ok;;#00FF00;;;;",
                        File.ReadAllLines(Path.Combine(ordner, CsvIO.FILE_STATUSTEXTE), CsvIO.Enc))
        For Each datei In {CsvIO.FILE_TABS, CsvIO.FILE_PANELS, CsvIO.FILE_STATUSTEXTE}
            Assert.True(File.Exists(Path.Combine(ordner, datei & ".bak")), datei)
        Next
        ' Only the tabs, panels and status texts files are written and backed up; the ISSI file
        ' gets no .bak.
        Assert.False(File.Exists(Path.Combine(ordner, CsvIO.FILE_ISSI & ".bak")))

        Dim neu = CsvIO.Load(ordner)
        Assert.Equal("A" & vbCrLf & "B,C", neu.PanelAt("1", 1, 4).Text)
        Assert.Equal({"1003", "12"}, neu.PanelAt("0", 1, 1).ZusatzIssis)
        ' Permanent, written as "1", survives the round trip.
        Assert.True(neu.StatusTextByHex("800A").Permanent)
        ' A ";" in a status text shifts no column, and a translucent colour keeps its alpha.
        Dim anfahrt = neu.StatusTextByHex("8005")
        Assert.Equal({"Ja,Nein", "#80FFFF00", "#000000"}, {anfahrt.Antworttext, HtmlColor.ToHex(anfahrt.BackColor), HtmlColor.ToHex(anfahrt.ForeColor)})
        Assert.Equal(3, neu.Tabs.Count)
    End Sub

End Class
