''' <summary>
''' Zentrales Datenmodell einer StatusPanel-Konfiguration: alle geladenen
''' Stammdaten plus die Panel-Liste. Eine Instanz je geöffneter
''' Konfiguration; das Hauptfenster hält sie.
''' </summary>
Public Class KonfigModell

    ''' <summary>Status, auf den ein leeres Panel zurückfällt (Sprechgruppe).</summary>
    Public Const DefaultStatusHex As String = "8004"

    ''' <summary>
    ''' Status definitions looked up by StatusTextByHex; the search ignores case and takes the first
    ''' matching entry, so with duplicate codes only the earliest entry counts.
    ''' </summary>
    Public Property StatusTexte As New List(Of StatusText)
    ''' <summary>Quelle: ISSI.csv (ISSI -> Klartext, OPTA, Bemerkung, Status, Zeit).</summary>
    Public Property IssiMap As New Dictionary(Of String, IssiInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Quelle: CallOut/TME_ISSI.csv (ISSI -> Name kurz/lang, TA-Status).</summary>
    Public Property TmeMap As New Dictionary(Of String, TmeInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Quelle: Sirenen/TSE_ISSI.csv (ISSI -> Name, Bemerkung).</summary>
    Public Property TseMap As New Dictionary(Of String, TseInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Quelle: CallOut/TA.csv (Wert -> Klartext, Text kurz, Farben).</summary>
    Public Property TaListe As New List(Of TaStatusDef)

    ''' <summary>
    ''' Base directory for relative audio paths in AudioDateiVorhanden; while it is empty, every
    ''' audio check returns False, even for absolute paths.
    ''' </summary>
    Public Property Folder As String = ""
    ''' <summary>
    ''' Tab definitions; panels refer to them through their Tab string, which is matched
    ''' case-insensitively against SpTab.Nummer.
    ''' </summary>
    Public Property Tabs As New List(Of SpTab)
    ''' <summary>
    ''' All panels of all tabs in one flat list; PanelsOfTab, PanelAt and Belegung filter it by tab
    ''' on every call.
    ''' </summary>
    Public Property Panels As New List(Of SpPanel)

    ''' <summary>Normalisiert eine ISSI für den Abgleich: führende Nullen weg
    ''' (StatusPanel.ini stellt sie oft mit Nullen voran: "00260003" = "260003").</summary>
    Public Shared Function NormIssi(issi As String) As String
        ' Null, empty or blank input gives "", so callers can test for a missing ISSI without a
        ' null check.
        If String.IsNullOrWhiteSpace(issi) Then Return ""
        ' Surrounding spaces go first, then leading zeros, e.g. " 00260003 " becomes "260003".
        Dim n = issi.Trim.TrimStart("0"c)
        ' An all-zero input such as "000" would otherwise become empty and look like a missing
        ' ISSI, so it is kept as "0".
        If n = "" Then n = "0"
        Return n
    End Function

    ' ====================================================================
    ' Tabs
    ' ====================================================================

    Public Function TabByNummer(nummer As String) As SpTab
        ' Returns Nothing for a null number; if several tabs share a number, only the first is
        ' ever found.
        If nummer Is Nothing Then Return Nothing
        Return Tabs.FirstOrDefault(Function(t) String.Equals(t.Nummer, nummer, StringComparison.OrdinalIgnoreCase))
    End Function

    ' ====================================================================
    ' Panels
    ' ====================================================================

    Public Function PanelsOfTab(nummer As String) As List(Of SpPanel)
        ' Sorted by row, then column, so Belegung handles panels from the top-left onward; that
        ' order decides which of two overlapping panels keeps a shared cell.
        Return Panels.Where(Function(p) String.Equals(p.Tab, nummer, StringComparison.OrdinalIgnoreCase)).
            OrderBy(Function(p) p.Zeile).ThenBy(Function(p) p.Spalte).ToList
    End Function

    ''' <summary>
    ''' Matches only a panel whose top-left cell is exactly here; a cell that is merely covered by
    ''' another panel's span returns Nothing, and only Belegung takes spans into account.
    ''' </summary>
    Public Function PanelAt(tab As String, zeile As Integer, spalte As Integer) As SpPanel
        Return Panels.FirstOrDefault(Function(p) String.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase) AndAlso
            p.Zeile = zeile AndAlso p.Spalte = spalte)
    End Function

    ' ====================================================================
    ' Nachschlagen von Status/TA-Status (FMS-Kürzel, Farben, Texte)
    ' ====================================================================

    Public Function StatusTextByHex(hex As String) As StatusText
        ' An empty code returns Nothing at once, so StatusKuerzel and StatusFarben go straight to
        ' their built-in tables.
        If String.IsNullOrEmpty(hex) Then Return Nothing
        Return StatusTexte.FirstOrDefault(Function(s) String.Equals(s.Hex, hex, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' First TA definition with this value, or Nothing; callers then use their own defaults.
    ''' </summary>
    Public Function TaByWert(wert As Integer) As TaStatusDef
        Return TaListe.FirstOrDefault(Function(t) t.Wert = wert)
    End Function

    ''' <summary>FMS-Kürzel eines Status-Hexcodes (z.B. "800A" -> "8").
    ''' Reihenfolge wie in TETRAcontrol: erst StatusTexte.csv, dann VDS 520.</summary>
    Public Function StatusKuerzel(hex As String) As String
        ' A StatusTexte entry with a non-empty FMS abbreviation overrides the built-in table
        ' below; an entry with an empty abbreviation does not.
        Dim s = StatusTextByHex(hex)
        If s IsNot Nothing AndAlso s.FmsKuerzel <> "" Then Return s.FmsKuerzel
        ' The built-in table is matched after upper-casing, so "800a" also gives "8"; codes that
        ' are not listed give "".
        Select Case hex.ToUpperInvariant()
            Case "0000", "0" : Return "0"
            Case "8002" : Return "5"
            Case "8003" : Return "1"
            Case DefaultStatusHex : Return "2"
            Case "8005" : Return "3"
            Case "8006" : Return "4"
            Case "8007" : Return "5"
            Case "8008" : Return "6"
            Case "8009" : Return "7"
            Case "800A" : Return "8"
            Case "800B" : Return "9"
            Case "800C" : Return "A"
            Case "80F7" : Return "J"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>Status-Farben eines Hexcodes (Fallback-VDS, falls StatusTexte.csv
    ''' keinen Eintrag hat).</summary>
    Public Sub StatusFarben(hex As String, ByRef back As Color, ByRef fore As Color)
        ' Start values that are kept when neither StatusTexte nor the fallback table sets a
        ' colour.
        back = Color.LightGray
        fore = Color.Black
        Dim s = StatusTextByHex(hex)
        If s IsNot Nothing Then
            If s.BackColor.HasValue Then back = s.BackColor.Value
            If s.ForeColor.HasValue Then fore = s.ForeColor.Value
            ' An entry that sets only one colour keeps that colour and takes the other from the
            ' fallback table; an entry with no colours is handled at the end, just like a missing
            ' entry. Example: an entry for "8007" with only a background colour keeps it and gets
            ' White as foreground from the table.
            If s.BackColor.HasValue OrElse s.ForeColor.HasValue Then
                Dim b2 As Color, f2 As Color
                ' Separate variables are needed because FallbackStatusFarben first resets its
                ' outputs to LightGray/Black, which would overwrite the colour already taken from
                ' the entry.
                FallbackStatusFarben(hex, b2, f2)
                If Not s.BackColor.HasValue Then back = b2
                If Not s.ForeColor.HasValue Then fore = f2
                Return
            End If
        End If
        ' Reached when there is no entry or the entry sets no colour; the table alone decides both
        ' colours.
        FallbackStatusFarben(hex, back, fore)
    End Sub

    Private Shared Sub FallbackStatusFarben(hex As String, ByRef back As Color, ByRef fore As Color)
        ' Reset first, so codes that are not listed end up LightGray/Black, and listed codes that
        ' set only a background keep a black foreground.
        back = Color.LightGray
        fore = Color.Black
        ' The match ignores case, and "0" is treated the same as "0000".
        Select Case hex.ToUpperInvariant()
            Case "0000", "0" : back = Color.FromArgb(255, 0, 0) : fore = Color.FromArgb(255, 255, 0)
            Case "8002" : back = Color.LightSkyBlue
            Case "8003" : back = Color.FromArgb(0, 255, 0) : fore = Color.Black
            Case DefaultStatusHex : back = Color.FromArgb(0, 160, 0) : fore = Color.Black
            Case "8005" : back = Color.FromArgb(255, 255, 0)
            Case "8006" : back = Color.FromArgb(255, 0, 0)
            Case "8007" : back = Color.FromArgb(0, 0, 255) : fore = Color.White
            Case "8008" : back = Color.FromArgb(64, 64, 64) : fore = Color.White
            Case "8009" : back = Color.FromArgb(255, 128, 0)
            Case "800A" : back = Color.FromArgb(255, 0, 128)
        End Select
    End Sub

    ''' <summary>FMS-Kürzel eines TA-Status-Werts.</summary>
    Public Function TaKuerzel(wert As Integer) As String
        ' The short text wins if it is set; otherwise the number itself is shown in decimal, e.g.
        ' 7 gives "7".
        Dim t = TaByWert(wert)
        If t IsNot Nothing AndAlso t.TextKurz <> "" Then Return t.TextKurz
        Return wert.ToString
    End Function

    ''' <summary>Farben eines TA-Status-Werts (Fallback: 15 = grün/schwarz,
    ''' 0 = rot/weiß).</summary>
    Public Sub TaFarben(wert As Integer, ByRef back As Color, ByRef fore As Color)
        ' White/Black stays for values that have no definition and are neither 15 nor 0.
        back = Color.White
        fore = Color.Black
        Dim t = TaByWert(wert)
        ' Any matching definition, even one without colours, blocks the built-in 15/0 colours;
        ' colours missing from it stay White/Black.
        If t IsNot Nothing Then
            If t.BackColor.HasValue Then back = t.BackColor.Value
            If t.ForeColor.HasValue Then fore = t.ForeColor.Value
        ElseIf wert = 15 Then
            back = Color.FromArgb(0, 255, 0) : fore = Color.Black
        ElseIf wert = 0 Then
            back = Color.FromArgb(255, 0, 0) : fore = Color.White
        End If
    End Sub

    ' ====================================================================
    ' Panelfeld auflösen (StatusPanelLogik.Aktualisiere -> ein Panel)
    ' ====================================================================

    ''' <summary>Bestimmt, was ein Panel laut Konfiguration anzeigen wuerde.
    ''' Reihenfolge wie TETRAcontrol StatusPanelLogik.Timer1: erst eine der
    ''' Fahrzeug-ISSIs (Panel-ISSI + Zusatz-ISSIs) auf einem Funkgeraet -
    ''' das juengste Funkgeraet gewinnt - dann Melder (Statusmeldeeinrichtung),
    ''' dann Sirene, sonst bleibt es ein Textfeld.</summary>
    Public Function Resolve(p As SpPanel) As PanelAnzeige
        Dim a As New PanelAnzeige
        ' Field colours come from the panel's own colours, with LightGray and Black passed as the
        ' defaults; only the vehicle branch can replace them later.
        a.FeldBack = HtmlColor.Effective(p.BackColor, Color.LightGray)
        a.FeldFore = HtmlColor.Effective(p.ForeColor, Color.Black)
        ' Setting the same foreground and background colour on a panel is the signal for the whole
        ' field to take the status colours (see the vehicle branch below). Unset colours never
        ' trigger this.
        Dim hatHintergrund As Boolean = p.BackColor.HasValue AndAlso p.ForeColor.HasValue AndAlso
            p.BackColor.Value.ToArgb = p.ForeColor.Value.ToArgb
        ' 1) Fahrzeug: jüngstes Funkgerät unter Panel-ISSI/Zusatz-ISSIs
        Dim f As IssiInfo = Nothing
        ' Each ISSI is normalised before the lookup. The device with the latest StatusZeit wins,
        ' and because the comparison is strict, a tie keeps the ISSI listed first. Example: the
        ' main ISSI has a time of 10:00 and an additional ISSI 10:05, so the additional one
        ' supplies the status.
        For Each z In p.AlleIssis()
            Dim fi As IssiInfo = Nothing
            If IssiMap.TryGetValue(NormIssi(z), fi) Then
                If f Is Nothing OrElse fi.StatusZeit > f.StatusZeit Then f = fi
            End If
        Next
        If f IsNot Nothing Then
            a.Art = PanelArt.Fahrzeug
            ' A panel text always beats the device's display name.
            a.Beschriftung = If(p.Text <> "", p.Text, f.Anzeigename())
            Dim t As TmeInfo = Nothing
            ' If the chosen device is also in the TME list, its TA status is shown instead of its
            ' status hex code.
            If TmeMap.TryGetValue(NormIssi(f.Issi), t) Then
                a.StatusKuerzel = TaKuerzel(t.TaStatus)
                Dim b1 As Color, f1 As Color
                TaFarben(t.TaStatus, b1, f1)
                a.StatusBack = b1 : a.StatusFore = f1
            Else
                ' An empty status code falls back to DefaultStatusHex, which shows "2" and that
                ' code's colours unless StatusTexte overrides them.
                Dim hex = If(f.StatusHex <> "", f.StatusHex, DefaultStatusHex)
                a.StatusKuerzel = StatusKuerzel(hex)
                Dim b1 As Color, f1 As Color
                StatusFarben(hex, b1, f1)
                a.StatusBack = b1 : a.StatusFore = f1
            End If
            ' Only vehicles use this takeover; the melder, siren and text field branches keep the
            ' panel's own field colours.
            If hatHintergrund Then
                a.FeldBack = a.StatusBack
                a.FeldFore = a.StatusFore
            End If
            Return a
        End If
        ' 2) Melder
        Dim m As TmeInfo = Nothing
        ' Only the panel's main ISSI is checked here, not the additional ISSIs. It is reached only
        ' when none of the ISSIs was found in IssiMap.
        If p.ISSI <> "" AndAlso TmeMap.TryGetValue(NormIssi(p.ISSI), m) Then
            a.Art = PanelArt.Melder
            a.Beschriftung = If(p.Text <> "", p.Text, m.NameKurz)
            a.StatusKuerzel = TaKuerzel(m.TaStatus)
            Dim b1 As Color, f1 As Color
            TaFarben(m.TaStatus, b1, f1)
            a.StatusBack = b1 : a.StatusFore = f1
            Return a
        End If
        ' 3) Sirene
        Dim s As TseInfo = Nothing
        ' The siren branch sets no status abbreviation or status colours, only fixed placeholder
        ' text.
        If p.ISSI <> "" AndAlso TseMap.TryGetValue(NormIssi(p.ISSI), s) Then
            a.Art = PanelArt.Sirene
            a.Beschriftung = If(p.Text <> "", p.Text, s.Name)
            a.SirenenStatus = "(Sirenenstatus)"
            Return a
        End If
        ' 4) Textfeld
        a.Art = PanelArt.Textfeld
        ' Fallback for panels whose ISSI is empty or appears in none of the three maps; Validate
        ' warns about the second case.
        a.Beschriftung = p.Text
        Return a
    End Function

    ' ====================================================================
    ' Belegungsraster: welches Panel sitzt (linke obere Zelle, unter
    ' Berücksichtigung der Spannweite) auf welcher Zelle eines Tabs?
    ' ====================================================================

    ''' <summary>Liefert das Belegungsraster des Tabs (Index [zeile, spalte]).
    ''' <paramref name="kollisionen"/> sammelt Panels, die eine bereits
    ''' belegte Zelle überlappen (Spannweitenüberlappung); <paramref
    ''' name="ueberhang"/> Panels, die über den Tab-Rand hinausragen würden.
    ''' Die restliche Konfiguration wird in beiden Fällen weiter verarbeitet.</summary>
    Public Function Belegung(tab As SpTab, ByRef kollisionen As List(Of SpPanel),
                             ByRef ueberhang As List(Of SpPanel)) As SpPanel(,)
        ' Both lists are created fresh on every call, so results from an earlier tab do not carry
        ' over.
        kollisionen = New List(Of SpPanel)
        ueberhang = New List(Of SpPanel)
        ' Visual Basic array bounds are upper indices, so for 3 rows the rows run 0..4. Only
        ' 1..Zeilen and 1..Spalten are filled; row 0, column 0 and the last index stay empty.
        Dim b(tab.Zeilen + 1, tab.Spalten + 1) As SpPanel
        For Each p In PanelsOfTab(tab.Nummer)
            ' Panels whose origin row or column is below 1 are skipped and appear in neither list;
            ' Validate reports them as out of range.
            If p.Zeile >= 1 AndAlso p.Spalte >= 1 Then
                Dim zs = p.RowSpan(), cs = p.ColSpan()
                ' Example: a panel in row 3 with RowSpan 2 on a 3-row tab ends in row 4, which is
                ' past 3, so it is counted as overhang, yet it still occupies row 3.
                If p.Zeile + zs - 1 > tab.Zeilen OrElse p.Spalte + cs - 1 > tab.Spalten Then
                    If Not ueberhang.Contains(p) Then ueberhang.Add(p)
                End If
                ' The loops stop at the tab edge, so an overhanging panel fills only its visible
                ' cells and never indexes past the array.
                For r = p.Zeile To Math.Min(p.Zeile + zs - 1, tab.Zeilen)
                    For c = p.Spalte To Math.Min(p.Spalte + cs - 1, tab.Spalten)
                        ' The panel that came earlier in row/column order keeps the cell. A later
                        ' panel is recorded once as a collision but still takes any of its cells
                        ' that are free.
                        If b(r, c) IsNot Nothing Then
                            If Not kollisionen.Contains(p) Then kollisionen.Add(p)
                        Else
                            b(r, c) = p
                        End If
                    Next
                Next
            End If
        Next
        Return b
    End Function

    ''' <summary>Prüft die Konfiguration auf Fehler. Liefert Meldungen
    ''' mit Prefix FEHLER/WARNUNG - eine Liste, kein Programmabbruch.</summary>
    Public Function Validate() As List(Of String)
        ' Messages are added in a fixed order: tabs, panels, layout per tab, panel count, status
        ' texts.
        Dim m As New List(Of String)

        ' HashSet.Add returns False for a number already seen, ignoring case, so each repeat of a
        ' number adds one error.
        Dim nummern As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each t In Tabs
            If String.IsNullOrWhiteSpace(t.Nummer) Then
                m.Add("FEHLER: Tab ohne Nummer/ID.")
            ElseIf Not nummern.Add(t.Nummer) Then
                m.Add($"FEHLER: Tab-ID '{t.Nummer}' ist mehrfach vergeben.")
            End If
            If t.Nummer.Contains("/") OrElse t.Nummer.Contains("#") Then
                m.Add($"WARNUNG: Tab-ID '{t.Nummer}' enthält '/' oder '#' - TETRAcontrol ersetzt diese durch '-'.")
            End If
            ' Limits of 1..25 columns and 1..30 rows only produce warnings; Belegung still builds
            ' a grid of the configured size.
            If t.Spalten < 1 OrElse t.Spalten > 25 Then
                m.Add($"WARNUNG: Tab '{t.Nummer}': Spalten {t.Spalten} außerhalb 1..25.")
            End If
            If t.Zeilen < 1 OrElse t.Zeilen > 30 Then
                m.Add($"WARNUNG: Tab '{t.Nummer}': Zeilen {t.Zeilen} außerhalb 1..30.")
            End If
        Next
        If TabByNummer("0") Is Nothing Then
            m.Add("WARNUNG: Kein Schnellauswahl-Tab '0' definiert - der untere/rechte Bereich bleibt leer.")
        End If

        Dim positionen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each p In Panels
            ' Positions are compared by Key, ignoring case; each repeat of a key adds its own
            ' error.
            Dim pos = p.Key()
            If Not positionen.Add(pos) Then
                m.Add($"FEHLER: Mehrere Panels auf Position {pos} - beim Laden gewinnt das letzte.")
            End If
            Dim tab = TabByNummer(p.Tab)
            If tab Is Nothing Then
                m.Add($"FEHLER: Panel '{Bez(p)}' verweist auf unbekannten Tab '{p.Tab}'.")
            Else
                ' Checks only the origin cell; whether a span fits is left to the Belegung pass
                ' below.
                If p.Zeile < 1 OrElse p.Zeile > tab.Zeilen Then
                    m.Add($"FEHLER: Panel '{Bez(p)}' ({pos}): Zeile außerhalb 1..{tab.Zeilen}.")
                End If
                If p.Spalte < 1 OrElse p.Spalte > tab.Spalten Then
                    m.Add($"FEHLER: Panel '{Bez(p)}' ({pos}): Spalte außerhalb 1..{tab.Spalten}.")
                End If
            End If
            If p.Text IsNot Nothing AndAlso p.Text.Contains(";") Then
                m.Add($"FEHLER: Panel '{Bez(p)}' ({pos}): Text enthält ';' - das zerstört die CSV-Struktur.")
            End If
            If p.Tab.Contains("/") OrElse p.Tab.Contains("#") OrElse p.Link.Contains("/") OrElse p.Link.Contains("#") Then
                m.Add($"WARNUNG: Panel '{Bez(p)}' ({pos}): '/' oder '#' in Tab/Link werden beim Laden zu '-'.")
            End If
            ' "$T" followed by a tab id must name an existing tab. "$A" followed by at least one
            ' character is accepted without further checks. Any other "$" link, including a bare
            ' "$T" or "$A", is reported as unknown. Example: "$T5" with no tab 5 gives a warning,
            ' and "$X" gives the unknown-token warning.
            If p.Link.StartsWith("$") Then
                If p.Link.StartsWith("$T") AndAlso p.Link.Length > 2 Then
                    If TabByNummer(p.Link.Substring(2)) Is Nothing Then
                        m.Add($"WARNUNG: Panel '{Bez(p)}' ({pos}): Tabwechsel '{p.Link}' zeigt auf unbekannten Tab.")
                    End If
                ElseIf Not p.Link.StartsWith("$A") OrElse p.Link.Length <= 2 Then
                    m.Add($"WARNUNG: Panel '{Bez(p)}' ({pos}): unbekanntes Link-Token '{p.Link}' (nur $T.. und $A.. werden ausgewertet).")
                End If
            End If
            If p.ISSI <> "" Then
                ' Normalised the same way Resolve does it, so "00260003" still matches a
                ' master-data key of "260003".
                Dim n = NormIssi(p.ISSI)
                If Not IssiMap.ContainsKey(n) AndAlso Not TmeMap.ContainsKey(n) AndAlso Not TseMap.ContainsKey(n) Then
                    m.Add($"WARNUNG: Panel '{Bez(p)}' ({pos}): ISSI '{p.ISSI}' in keiner Stammdatenliste gefunden - wird als Textfeld dargestellt.")
                End If
            End If
            If p.ZusatzIssis.Count > SpPanel.MaxZusatzIssis Then
                m.Add($"WARNUNG: Panel '{Bez(p)}' ({pos}): mehr als {SpPanel.MaxZusatzIssis} Zusatz-ISSIs - die überzähligen werden ignoriert.")
            End If
            For Each zi In p.ZusatzIssis
                ' Must be all digits and at least two characters long, e.g. "7" and "12a" are both
                ' reported.
                If Not zi.All(AddressOf Char.IsDigit) OrElse zi.Length < 2 Then
                    m.Add($"WARNUNG: Panel '{Bez(p)}' ({pos}): Zusatz-ISSI '{zi}' ist nicht numerisch (oder zu kurz) und geht verloren.")
                End If
            Next
        Next

        ' Belegung is called only for its two lists; the grid it returns is not used. Panels that
        ' point to unknown tabs never reach this check.
        For Each t In Tabs
            Dim kollisionen As List(Of SpPanel) = Nothing, ueberhang As List(Of SpPanel) = Nothing
            Belegung(t, kollisionen, ueberhang)
            For Each p In kollisionen
                m.Add($"FEHLER: Tab '{t.Nummer}': Panel '{Bez(p)}' ({p.Key()}) überlappt eine bereits belegte Zelle (Spannweite).")
            Next
            For Each p In ueberhang
                m.Add($"FEHLER: Tab '{t.Nummer}': Panel '{Bez(p)}' ({p.Key()}) ragt mit seiner Spannweite über den Tab-Rand hinaus.")
            Next
        Next

        If Panels.Count > 25 Then
            m.Add($"WARNUNG: {Panels.Count} Statusfelder - unterhalb der Lizenzstufe 'Leitstelle' sind nur 25 möglich.")
        End If

        For Each s In StatusTexte
            ' Empty texts are fine; only texts of 1 to 3 characters are reported.
            If s.SdsText <> "" AndAlso s.SdsText.Length <= 3 Then
                m.Add($"WARNUNG: StatusTexte '{s.Hex}': SDS-Text-zu-Status ist <= 3 Zeichen und wird ignoriert.")
            End If
            If s.LipAbfrage <> "" AndAlso s.LipAbfrage.Length <> 1 Then
                m.Add($"WARNUNG: StatusTexte '{s.Hex}': LIP-Abfrage muss genau 1 Zeichen sein, sonst wird sie ignoriert.")
            End If
            If s.AudioDatei <> "" Then
                ' The test is a case-insensitive substring check for ".wav" anywhere in the name;
                ' whether the file exists is checked only when that test passes.
                If Not s.AudioDatei.ToLowerInvariant.Contains(".wav") Then
                    m.Add($"WARNUNG: StatusTexte '{s.Hex}': Audio-Datei '{s.AudioDatei}' ist keine .wav und wird ignoriert.")
                ElseIf Not AudioDateiVorhanden(s.AudioDatei) Then
                    m.Add($"WARNUNG: StatusTexte '{s.Hex}': Audio-Datei '{s.AudioDatei}' existiert nicht im Ordner und wird ignoriert.")
                End If
            End If
        Next

        Return m
    End Function

    ''' <summary>Prüft, ob eine Audio-Datei (relativ zum Ordner der
    ''' Konfiguration, oder absolut) existiert.</summary>
    Public Function AudioDateiVorhanden(datei As String) As Boolean
        If String.IsNullOrWhiteSpace(datei) OrElse Folder = "" Then Return False
        ' Any exception from the path handling, such as invalid path characters, counts as a
        ' missing file.
        Try
            If System.IO.Path.IsPathRooted(datei) Then Return System.IO.File.Exists(datei)
            Return System.IO.File.Exists(System.IO.Path.Combine(Folder, datei))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the panel label used in messages; line breaks in the text are replaced by spaces so
    ''' that each message stays on one line. Without text it uses the ISSI, otherwise a placeholder.
    ''' </summary>
    Private Shared Function Bez(p As SpPanel) As String
        If p.Text <> "" Then Return p.Text.Replace(vbCrLf, " ")
        If p.ISSI <> "" Then Return p.ISSI
        Return "(ohne Text)"
    End Function

End Class
