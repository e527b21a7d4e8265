''' <summary>
''' Checks that CsvIO reads a CallOut folder built by CallOutOrdner into the model and writes it
''' back. The load test follows each CSV into the model: colours, clamped tab sizes, split GSSI
''' lists, an empty priority, favourite overrides, and the programme list from the Sirenen folder
''' beside it. The save test adds a favourite, saves, and checks the rewritten lines, the .bak
''' copies and a reload.
''' </summary>
Public Class CsvIOTests

    <Fact>
    Sub Load_liest_alle_CallOut_Dateien_und_die_Sirenenprogramme()
        Dim m = CsvIO.Load(CallOutOrdner())

        ' Priorities keep file order: the file lists 3 before 1.
        Assert.Equal({3, 1}, m.Prioritaeten.Select(Function(p) p.Wert))
        ' "#000080" is read as opaque navy, while priority 1's empty fourth field leaves ForeColor
        ' as Nothing.
        Assert.Equal(Color.FromArgb(255, 0, 0, 128).ToArgb(), m.Prioritaeten(0).ForeColor.Value.ToArgb())
        Assert.Null(m.Prioritaeten(1).ForeColor)
        Assert.Equal("Brand Wohnhaus", m.Texte.Single().Text)
        ' Umlauts come through code page 1252; sizes are clamped to 1..10.
        Assert.Equal("Übersicht", m.Tabs(0).Name)
        ' Tab S2 is written as "12;x": 12 columns are clamped to 10, and the non-numeric row count
        ' ends as 1.
        Assert.Equal({10, 1}, {m.Tabs(1).Spalten, m.Tabs(1).Zeilen})
        ' " 484$BA34 + +100" is split at '+', each part trimmed and the empty part dropped.
        Assert.Equal({"484$BA34", "100"}, m.Szenarien(0).GSSIList)
        ' R1 has an empty priority field, which loads as -1.
        Assert.Equal(-1, m.Szenarien(1).Prio)
        Dim f = m.Favoriten(1)
        Assert.Equal({"M", "$TS2", "Wechsel", "Über"}, {f.Tab, f.Szenario, f.Name, f.TextOverride})
        Assert.Equal(1, f.PrioOverride)
        Assert.Null(m.Favoriten(0).PrioOverride)
        ' Comment lines are skipped and duplicate programme names kept once.
        Assert.Equal({"Probealarm", "Warnung"}, m.Sirenenprogramme)
    End Sub

    <Fact>
    Sub Save_schreibt_alle_Dateien_und_sichert_die_alten_als_bak()
        Dim ordner = CallOutOrdner()
        Dim alt = File.ReadAllText(Path.Combine(ordner, CsvIO.FILE_SZENARIEN), CsvIO.Enc)
        Dim m = CsvIO.Load(ordner)
        m.Favoriten.Add(New CoFavorit With {.Tab = "S2", .Zeile = 1, .Spalte = 4, .Szenario = "R1"})

        CsvIO.Save(m)

        For Each datei In {CsvIO.FILE_PRIO, CsvIO.FILE_TEXTE, CsvIO.FILE_TABS, CsvIO.FILE_SZENARIEN, CsvIO.FILE_FAVORITEN}
            Assert.True(File.Exists(Path.Combine(ordner, datei & ".bak")), datei)
        Next
        ' The backup holds exactly the text the file had before Save.
        Assert.Equal(alt, File.ReadAllText(Path.Combine(ordner, CsvIO.FILE_SZENARIEN & ".bak"), CsvIO.Enc))
        Dim szenarien = File.ReadAllLines(Path.Combine(ordner, CsvIO.FILE_SZENARIEN), CsvIO.Enc)
        ' On save the GSSI list is joined with '+' again, and R1's -1 priority is written as an
        ' empty field.
        Assert.Equal({CsvIO.HEADER_SZENARIEN, "B1;Brand;Feuer;3;484$BA34+100;1234", "R1;Rett;;;;"}, szenarien)
        Assert.Contains("M;2;3;$TS2;Wechsel;#00FF00;;1;Über",
                        File.ReadAllLines(Path.Combine(ordner, CsvIO.FILE_FAVORITEN), CsvIO.Enc))

        Dim neu = CsvIO.Load(ordner)
        Assert.Equal(3, neu.Favoriten.Count)
        ' The lowercase "s2" still finds the favourite on tab S2.
        Assert.Equal("R1", neu.FavAt("s2", 1, 4).Szenario)
        Assert.Equal(2, neu.Prioritaeten.Count)
    End Sub

End Class
