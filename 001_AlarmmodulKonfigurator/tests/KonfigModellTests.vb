''' <summary>
''' Tests KonfigModell.Validate and ResolveDarstellung on a small model from Modell: one 3x2 tab
''' "M", scenario B1 with priority 3, two priorities and one siren programme. Fav adds a favourite,
''' on tab M unless another tab is given. Validate returns finding strings that start with "FEHLER"
''' or "WARNUNG", and the tests check both exact texts and their counts. ResolveDarstellung fills
''' label and colours through ByRef arguments.
''' </summary>
Public Class KonfigModellTests

    ''' <summary>
    ''' Priority 3 has both colours and priority 1 only a background, so the fallback to black can
    ''' be tested.
    ''' </summary>
    Private Shared Function Modell() As KonfigModell
        Dim m As New KonfigModell
        m.Tabs.Add(New CoTab With {.Nummer = "M", .Spalten = 3, .Zeilen = 2})
        m.Szenarien.Add(New CoSzenario With {.ID = "B1", .Name = "Brand", .Prio = 3})
        m.Prioritaeten.Add(New CoPrio With {.Wert = 3, .BackColor = Color.Yellow, .ForeColor = Color.Navy})
        m.Prioritaeten.Add(New CoPrio With {.Wert = 1, .BackColor = Color.Red})
        m.Sirenenprogramme.Add("Probealarm")
        Return m
    End Function

    Private Shared Sub Fav(m As KonfigModell, zeile As Integer, spalte As Integer, szenario As String, Optional tab As String = "M")
        m.Favoriten.Add(New CoFavorit With {.Tab = tab, .Zeile = zeile, .Spalte = spalte, .Szenario = szenario})
    End Sub

    <Fact>
    Sub Validate_ohne_Befund_bei_gueltiger_Konfiguration()
        Dim m = Modell()
        ' These three GSSI forms give no finding; the warning test uses close variants of them
        ' that do.
        m.Szenarien(0).GSSIList.AddRange({"484", "484$BA34", "484&1"})
        ' The lowercase "b1" still matches scenario B1.
        Fav(m, 1, 1, "b1")
        ' A tab switch to the existing tab, a known programme, "$XA", a bare "$P" and an empty
        ' scenario all pass without a finding.
        Fav(m, 1, 2, "$TM")
        Fav(m, 1, 3, "$PProbealarm")
        Fav(m, 2, 1, "$XA")
        Fav(m, 2, 2, "$P")
        Fav(m, 2, 3, "")
        Assert.Empty(m.Validate())
    End Sub

    <Fact>
    Sub Validate_meldet_IDs_Tabs_Positionen_und_Szenarien_als_FEHLER()
        Dim m = Modell()
        ' "b1" and "m" collide with "B1" and "M" although the case differs.
        m.Szenarien.Add(New CoSzenario With {.ID = "b1"})
        m.Tabs.Add(New CoTab With {.Nummer = "m"})
        Fav(m, 1, 1, "B1")
        ' Two favourites share M/1/1; the asserts below expect one "Mehrere Favoriten" finding for
        ' that position.
        Fav(m, 1, 1, "B1")
        ' Row 3 is outside the tab's two rows, and column 4 on the next line is outside its three
        ' columns.
        Fav(m, 3, 1, "B1")
        Fav(m, 1, 4, "B1")
        Fav(m, 2, 2, "XX")
        ' The favourite has no name, so the finding for its unknown tab quotes an empty name.
        Fav(m, 1, 1, "B1", "Q")

        Dim befunde = m.Validate()

        Assert.Contains("FEHLER: Szenario-ID 'b1' ist mehrfach vergeben.", befunde)
        Assert.Contains("FEHLER: Tab-Nummer 'm' ist mehrfach vergeben.", befunde)
        Assert.Contains("FEHLER: Mehrere Favoriten auf Position M/1/1.", befunde)
        Assert.Contains("FEHLER: Favorit auf M/3/1: Zeile außerhalb 1..2.", befunde)
        Assert.Contains("FEHLER: Favorit auf M/1/4: Spalte außerhalb 1..3.", befunde)
        Assert.Contains("FEHLER: Favorit auf M/2/2 verweist auf unbekanntes Szenario 'XX'.", befunde)
        Assert.Contains("FEHLER: Favorit '' verweist auf unbekannten Tab 'Q'.", befunde)
        ' Seven problems, each reported exactly once.
        Assert.Equal(7, befunde.Count)
    End Sub

    <Fact>
    Sub Validate_warnt_bei_Spezial_Tokens_und_GSSI_Formen()
        Dim m = Modell()
        ' Each of these four GSSIs yields its own format warning.
        m.Szenarien(0).GSSIList.AddRange({"484$BA345", "484$XY", "484&A", "48A"})
        m.Szenarien(0).ISSIList.Add("12a")
        Fav(m, 1, 1, "$TZ")
        Fav(m, 1, 2, "$PFlut")
        Fav(m, 1, 3, "$XQ")

        Dim befunde = m.Validate()

        Assert.Contains("WARNUNG: Tabwechsel-Token '$TZ' verweist auf unbekannten Tab 'Z'.", befunde)
        Assert.Contains("WARNUNG: Sirenenprogramm-Token '$PFlut' nicht in TSE_Programme.csv gefunden.", befunde)
        Assert.Contains("WARNUNG: Unbekanntes Spezial-Token '$XQ'.", befunde)
        For Each g In {"484$BA345", "484$XY", "484&A", "48A"}
            Assert.Contains($"WARNUNG: Szenario 'B1': GSSI '{g}' hat unerwartetes Format.", befunde)
        Next
        Assert.Contains("WARNUNG: Szenario 'B1': ISSI '12a' ist nicht numerisch.", befunde)
        ' Eight findings: three token warnings, four GSSI warnings and one ISSI warning.
        Assert.Equal(8, befunde.Count)

        ' Without a programme list every programme name is accepted.
        m.Sirenenprogramme.Clear()
        Assert.DoesNotContain(m.Validate(), Function(b) b.Contains("$PFlut"))
    End Sub

    <Fact>
    Sub ResolveDarstellung_folgt_der_Fallback_Kette()
        Dim m = Modell()
        ' label, back and fore are overwritten by every ResolveDarstellung call below.
        Dim label As String = Nothing, back As Color, fore As Color

        ' Scenario name and the scenario's priority colours.
        m.ResolveDarstellung(New CoFavorit With {.Szenario = "B1"}, label, back, fore)
        ' With neither a name nor colours of its own, the favourite shows scenario B1's name and
        ' priority 3's yellow on navy.
        Assert.Equal({"Brand", Color.Yellow.ToArgb(), Color.Navy.ToArgb()}, {label, back.ToArgb(), fore.ToArgb()})

        ' Own name and priority override; a priority without text colour falls back to black.
        m.ResolveDarstellung(New CoFavorit With {.Szenario = "B1", .Name = "Eigen", .PrioOverride = 1}, label, back, fore)
        ' Priority 1 has no text colour, so the text falls back to black.
        Assert.Equal({"Eigen", Color.Red.ToArgb(), Color.Black.ToArgb()}, {label, back.ToArgb(), fore.ToArgb()})

        ' Own colours win over the priority colours.
        m.ResolveDarstellung(New CoFavorit With {.Szenario = "B1", .BackColor = Color.Green, .ForeColor = Color.White}, label, back, fore)
        Assert.Equal({Color.Green.ToArgb(), Color.White.ToArgb()}, {back.ToArgb(), fore.ToArgb()})

        ' Unknown scenarios and special tokens show the token in grey; a token never looks up a
        ' scenario, even one of the same ID.
        m.Szenarien.Add(New CoSzenario With {.ID = "$XA", .Name = "Falsch", .Prio = 3})
        For Each token In {"ZZ", "$XA"}
            m.ResolveDarstellung(New CoFavorit With {.Szenario = token}, label, back, fore)
            ' Both the unknown ID and the token are shown as the label, on Gainsboro with black
            ' text.
            Assert.Equal({token, Color.Gainsboro.ToArgb(), Color.Black.ToArgb()}, {label, back.ToArgb(), fore.ToArgb()})
        Next
    End Sub

End Class
