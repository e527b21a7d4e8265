''' <summary>
''' Tests three KonfigModell functions. Resolve decides from the loaded master data whether a panel
''' is a vehicle, pager, siren or plain text field, and works out its label, status code and
''' colours. Belegung lays a tab's panels, spans included, onto a cell grid and reports collisions
''' and overhangs. Validate collects FEHLER and WARNUNG findings over tabs, panels and status texts.
''' Panel builds a panel with an ISSI, extra ISSIs and empty text.
''' </summary>
Public Class KonfigModellTests

    Private Shared Function Panel(issi As String, ParamArray zusatz As String()) As SpPanel
        Return New SpPanel With {.ISSI = issi, .Text = "", .ZusatzIssis = zusatz.ToList()}
    End Function

    <Fact>
    Sub Resolve_bestimmt_Fahrzeug_Melder_Sirene_und_Textfeld()
        ' Resolve draws on the status texts and the ISSI, TME and TSE maps from the test folder.
        Dim m = CsvIO.Load(KonfigOrdner())

        ' Radio with a status text of its own: FMS code and colours from StatusTexte.csv.
        Dim a = m.Resolve(Panel("1001"))
        ' 1001 resolves as a vehicle labelled "HLF 1" with status code "3".
        Assert.Equal({PanelArt.Fahrzeug.ToString(), "HLF 1", "3"}, {a.Art.ToString(), a.Beschriftung, a.StatusKuerzel})
        Assert.Equal(Color.Yellow.ToArgb(), a.StatusBack.ToArgb())

        ' The youngest radio among panel and extra ISSIs wins; 800A falls back to the VDS table.
        a = m.Resolve(Panel("1001", "1002", "1003"))
        ' Status code "8" and the pink status colour come from the fallback table, since
        ' StatusTexte.csv has no 800A entry.
        Assert.Equal({"RTW 3", "8"}, {a.Beschriftung, a.StatusKuerzel})
        Assert.Equal(Color.FromArgb(255, 0, 128).ToArgb(), a.StatusBack.ToArgb())

        ' Equal panel colours fill the whole field with the status colour; "$$" picks the name.
        Dim gleich = Panel("1002")
        ' Equal background and text colours on the panel trigger the full fill with the status
        ' colour.
        gleich.BackColor = Color.White : gleich.ForeColor = Color.White
        a = m.Resolve(gleich)
        Assert.Equal({"RTW-Zwei", "4"}, {a.Beschriftung, a.StatusKuerzel})
        Assert.Equal({Color.Red.ToArgb(), Color.Red.ToArgb()}, {a.FeldBack.ToArgb(), a.StatusBack.ToArgb()})

        ' Pager by normalised ISSI with its TA status.
        a = m.Resolve(Panel("02001"))
        Assert.Equal({PanelArt.Melder.ToString(), "ME Meier", "B"}, {a.Art.ToString(), a.Beschriftung, a.StatusKuerzel})
        Assert.Equal(Color.Lime.ToArgb(), a.StatusBack.ToArgb())

        ' Extra ISSIs never make a pager or siren.
        a = m.Resolve(Panel("3001", "2001"))
        ' A siren shows a fixed "(Sirenenstatus)" text, and the pager ISSI 2001 among the extra
        ' ISSIs changes nothing.
        Assert.Equal({PanelArt.Sirene.ToString(), "Sirene Markt", "(Sirenenstatus)"}, {a.Art.ToString(), a.Beschriftung, a.SirenenStatus})

        Dim text = Panel("999")
        text.Text = "Nur Text"
        a = m.Resolve(text)
        ' ISSI 999 is in no master list, so the panel is a text field labelled with its own text.
        Assert.Equal({PanelArt.Textfeld.ToString(), "Nur Text"}, {a.Art.ToString(), a.Beschriftung})
    End Sub

    <Fact>
    Sub Belegung_meldet_Kollisionen_und_Ueberhang()
        Dim m As New KonfigModell
        ' A 3x3 tab; Belegung is indexed (row, column), 1-based.
        Dim tab As New SpTab With {.Nummer = "1", .Spalten = 3, .Zeilen = 3}
        m.Tabs.Add(tab)
        ' "S2Z2" spans two columns and two rows, covering (1,1), (1,2), (2,1) and (2,2).
        Dim gross As New SpPanel With {.Tab = "1", .Zeile = 1, .Spalte = 1, .Optionen = "S2Z2"}
        ' "S2" would cover (2,2) and (2,3), but (2,2) is already taken by the large panel.
        Dim darunter As New SpPanel With {.Tab = "1", .Zeile = 2, .Spalte = 2, .Optionen = "S2"}
        ' "Z2" would reach row 4 of a three-row tab, so the panel overhangs.
        Dim rand As New SpPanel With {.Tab = "1", .Zeile = 3, .Spalte = 3, .Optionen = "Z2"}
        ' Added in reverse, yet the large panel still gets (2,2), so placement does not follow
        ' list order.
        m.Panels.AddRange({rand, darunter, gross})

        Dim kollisionen As List(Of SpPanel) = Nothing, ueberhang As List(Of SpPanel) = Nothing
        ' Both lists are ByRef outputs filled by Belegung.
        Dim b = m.Belegung(tab, kollisionen, ueberhang)

        Assert.Same(gross, b(2, 2))
        ' The colliding panel still takes its free cells; the overhanging one is clipped.
        Assert.Same(darunter, b(2, 3))
        Assert.Same(rand, b(3, 3))
        Assert.Equal({darunter}, kollisionen)
        Assert.Equal({rand}, ueberhang)
    End Sub

    <Fact>
    Sub Validate_meldet_Fehler_und_Warnungen()
        Dim m As New KonfigModell
        m.Tabs.Add(New SpTab With {.Nummer = "1", .Spalten = 2, .Zeilen = 2})
        ' A second tab "1" with default sizes, which duplicates the ID.
        m.Tabs.Add(New SpTab With {.Nummer = "1"})
        ' A ';' in the text and a tab switch to the unknown tab "X".
        m.Panels.Add(New SpPanel With {.Tab = "1", .Zeile = 1, .Spalte = 1, .Text = "A;B", .Link = "$TX"})
        ' Same position as the panel above, with a link token outside $T and $A.
        m.Panels.Add(New SpPanel With {.Tab = "1", .Zeile = 1, .Spalte = 1, .Text = "Doppelt", .Link = "$Q"})
        ' Column 3 lies outside the tab's two columns, and ISSI 777 is in no master list.
        m.Panels.Add(New SpPanel With {.Tab = "1", .Zeile = 2, .Spalte = 3, .ISSI = "777"})
        ' Tab 9 does not exist; "$AAlarm" itself causes no finding.
        m.Panels.Add(New SpPanel With {.Tab = "9", .Zeile = 1, .Spalte = 1, .Link = "$AAlarm", .Text = "Weg"})
        ' "12" is two characters for the LIP query, and the audio file is not a .wav.
        m.StatusTexte.Add(New StatusText With {.Hex = "8005", .SdsText = "kurz", .LipAbfrage = "12", .AudioDatei = "a.mp3"})

        Dim befunde = m.Validate()

        Assert.Contains("FEHLER: Tab-ID '1' ist mehrfach vergeben.", befunde)
        Assert.Contains("WARNUNG: Kein Schnellauswahl-Tab '0' definiert - der untere/rechte Bereich bleibt leer.", befunde)
        Assert.Contains("FEHLER: Panel 'A;B' (1#1#1): Text enthält ';' - das zerstört die CSV-Struktur.", befunde)
        Assert.Contains("FEHLER: Mehrere Panels auf Position 1#1#1 - beim Laden gewinnt das letzte.", befunde)
        Assert.Contains("WARNUNG: Panel 'A;B' (1#1#1): Tabwechsel '$TX' zeigt auf unbekannten Tab.", befunde)
        Assert.Contains("WARNUNG: Panel 'Doppelt' (1#1#1): unbekanntes Link-Token '$Q' (nur $T.. und $A.. werden ausgewertet).", befunde)
        Assert.Contains("FEHLER: Panel '777' (1#2#3): Spalte außerhalb 1..2.", befunde)
        Assert.Contains("WARNUNG: Panel '777' (1#2#3): ISSI '777' in keiner Stammdatenliste gefunden - wird als Textfeld dargestellt.", befunde)
        Assert.Contains("FEHLER: Panel 'Weg' verweist auf unbekannten Tab '9'.", befunde)
        Assert.Contains("FEHLER: Tab '1': Panel 'Doppelt' (1#1#1) überlappt eine bereits belegte Zelle (Spannweite).", befunde)
        Assert.Contains("FEHLER: Tab '1': Panel '777' (1#2#3) ragt mit seiner Spannweite über den Tab-Rand hinaus.", befunde)
        Assert.Contains("WARNUNG: StatusTexte '8005': LIP-Abfrage muss genau 1 Zeichen sein, sonst wird sie ignoriert.", befunde)
        Assert.Contains("WARNUNG: StatusTexte '8005': Audio-Datei 'a.mp3' ist keine .wav und wird ignoriert.", befunde)
        ' "$A" with a target and an SDS text over three characters pass.
        Assert.DoesNotContain(befunde, Function(b) b.Contains("$AAlarm") OrElse b.Contains("SDS"))
        ' The doubled tab "1" lays out its panels twice, so the overlap is reported twice.
        Assert.Equal(14, befunde.Count)
    End Sub

End Class
