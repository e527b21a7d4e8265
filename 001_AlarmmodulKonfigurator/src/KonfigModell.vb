Imports System.Drawing

''' <summary>
''' Reines Modell eines geoeffneten Konfigurationsordners.
''' Hier liegen KEINE UI-Typen (Control, Form, TabPage), damit bleibt der IO-Layer
''' frei von UI-Abhaengigkeiten. Die App traegt das Modell zwischen Laden / Bearbeiten / Speichern.
''' </summary>
Public Class KonfigModell

    Public Property Folder As String = ""

    Public Property Prioritaeten As New List(Of CoPrio)
    Public Property Texte As New List(Of CoText)
    Public Property Tabs As New List(Of CoTab)
    Public Property Szenarien As New List(Of CoSzenario)
    Public Property Favoriten As New List(Of CoFavorit)

    ' Bekannte Sirenenprogramme (Spaltenkoepfe/Zeilen aus TSE_Programme.csv).
    ' Nur als Hilfewerte fuer Validierung/Auswahl. Leer = keine externe Liste vorhanden.
    Public Property Sirenenprogramme As New List(Of String)

    ''' <summary>Liefert den Tab zu einer Nummer, oder Nothing.</summary>
    Public Function TabByNummer(nummer As String) As CoTab
        ' Matching ignores case and returns the first hit, so with duplicate numbers the earliest
        ' tab wins; Validate reports such duplicates.
        Return Tabs.FirstOrDefault(Function(t) String.Equals(t.Nummer, nummer, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Liefert das Szenario zu einer ID, oder Nothing.</summary>
    Public Function SzenarioById(id As String) As CoSzenario
        Return Szenarien.FirstOrDefault(Function(s) String.Equals(s.ID, id, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Liefert die Prioritaet zu einem Wert, oder Nothing.</summary>
    Public Function PrioByWert(wert As Integer) As CoPrio
        ' With several entries of the same value, the first in list order supplies the colours.
        Return Prioritaeten.FirstOrDefault(Function(p) p.Wert = wert)
    End Function

    ''' <summary>Liefert den Favoriten auf einer bestimmten Position, oder Nothing.</summary>
    Public Function FavAt(tab As String, zeile As Integer, spalte As Integer) As CoFavorit
        ' On a doubly used position only the first favourite is returned; Validate flags the
        ' clash.
        Return Favoriten.FirstOrDefault(Function(f) String.Equals(f.Tab, tab, StringComparison.OrdinalIgnoreCase) AndAlso f.Zeile = zeile AndAlso f.Spalte = spalte)
    End Function

    ''' <summary>
    ''' Loest die effektive Anzeige auf. Fallback-Kette:
    ''' eigener Favoritenname -> Szenarioname -> Szenario-Token, als Default Priofarbe sonst Grau.
    ''' Fuer Spezial-Tokens / fehlendes Szenario: Text = Szenario-Token.
    ''' </summary>
    Public Sub ResolveDarstellung(fav As CoFavorit, ByRef label As String,
                                  ByRef back As Color, ByRef fore As Color)
        ' Special tokens never look up a scenario, so their label is the token itself and their
        ' colour comes only from an override or favourite colour.
        Dim szen As CoSzenario = Nothing
        If Not fav.IstSpezial() AndAlso Not String.IsNullOrEmpty(fav.Szenario) Then
            szen = SzenarioById(fav.Szenario)
        End If

        ' Label: Favoritenname, sonst Szenarioname, sonst Anzeige-Text/Token
        If Not String.IsNullOrEmpty(fav.Name) Then
            label = fav.Name
        ElseIf szen IsNot Nothing Then
            label = szen.Name
        Else
            label = fav.Szenario
        End If

        ' Prio fuer Farbe: Override des Favoriten, sonst Szenario-Default, sonst -1
        Dim prio As Integer = -1
        If fav.PrioOverride.HasValue Then
            prio = fav.PrioOverride.Value
        ElseIf szen IsNot Nothing Then
            prio = szen.Prio
        End If

        ' Example: no name, scenario with Name "Brand" and Prio 3, no override gives label "Brand"
        ' and the colours of priority 3.
        Dim bD As Color = Color.Gainsboro
        Dim fD As Color = Color.Black
        If prio >= 0 Then
            Dim p = PrioByWert(prio)
            If p IsNot Nothing Then
                bD = HtmlColor.Effective(p.BackColor, bD)
                fD = HtmlColor.Effective(p.ForeColor, fD)
            End If
        End If

        ' Favoritenfarbe hat Vorrang; sonst Priofarbe; sonst Grau
        back = HtmlColor.Effective(fav.BackColor, bD)
        fore = HtmlColor.Effective(fav.ForeColor, fD)
    End Sub

    ''' <summary>
    ''' Validierung. Liefert eine Liste merkbarer Probleme.
    ''' Harte Verstoesse sind mit "FEHLER:", blockieren aber nicht das Laden.
    ''' </summary>
    Public Function Validate() As List(Of String)
        ' Collects every problem instead of stopping at the first, so one run lists everything to
        ' correct.
        Dim probleme As New List(Of String)

        ' Szenarien: eindeutige ID, gueltige Daten
        Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each s In Szenarien
            ' Blank IDs are not added to the set, so several of them each give "ohne ID", never a
            ' duplicate message.
            If String.IsNullOrWhiteSpace(s.ID) Then
                probleme.Add("FEHLER: Szenario ohne ID.")
            ElseIf Not ids.Add(s.ID) Then
                probleme.Add($"FEHLER: Szenario-ID '{s.ID}' ist mehrfach vergeben.")
            End If
            ' -1 is allowed here because it stands for "no priority" in ResolveDarstellung.
            If s.Prio < -1 OrElse s.Prio > 16 Then
                probleme.Add($"WARNUNG: Szenario '{s.ID}' hat Prio {s.Prio} (erwartet -1..16).")
            End If
            For Each g In s.GSSIList
                If Not GssiTokenOk(g) Then
                    probleme.Add($"WARNUNG: Szenario '{s.ID}': GSSI '{g}' hat unerwartetes Format.")
                End If
            Next
            For Each i In s.ISSIList
                If Not i.All(AddressOf Char.IsDigit) Then
                    probleme.Add($"WARNUNG: Szenario '{s.ID}': ISSI '{i}' ist nicht numerisch.")
                End If
            Next
        Next

        ' Tabs: eindeutige Nummer, Plausibilitaet
        Dim nums As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each t In Tabs
            If String.IsNullOrWhiteSpace(t.Nummer) Then
                probleme.Add("FEHLER: Tab ohne Nummer.")
            ElseIf Not nums.Add(t.Nummer) Then
                probleme.Add($"FEHLER: Tab-Nummer '{t.Nummer}' ist mehrfach vergeben.")
            End If
            If t.Spalten < 1 OrElse t.Spalten > 10 Then
                probleme.Add($"WARNUNG: Tab '{t.Nummer}': Spalten {t.Spalten} außerhalb 1..10.")
            End If
            If t.Zeilen < 1 OrElse t.Zeilen > 10 Then
                probleme.Add($"WARNUNG: Tab '{t.Nummer}': Zeilen {t.Zeilen} außerhalb 1..10.")
            End If
        Next

        ' Favoriten: Zieltab vorhanden, keine Doppelbelegung, Szenario/Token valide
        Dim belegt As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each f In Favoriten
            ' Example key "2/1/3"; the set ignores case, so tab "a" and "A" count as the same
            ' position, as in FavAt.
            Dim key = $"{f.Tab}/{f.Zeile}/{f.Spalte}"
            If Not belegt.Add(key) Then
                probleme.Add($"FEHLER: Mehrere Favoriten auf Position {key}.")
            End If
            Dim t = TabByNummer(f.Tab)
            ' Row and column bounds are checked only when the tab exists, since they come from
            ' that tab's own size.
            If t Is Nothing Then
                probleme.Add($"FEHLER: Favorit '{f.Name}' verweist auf unbekannten Tab '{f.Tab}'.")
            Else
                If f.Zeile < 1 OrElse f.Zeile > t.Zeilen Then
                    probleme.Add($"FEHLER: Favorit auf {key}: Zeile außerhalb 1..{t.Zeilen}.")
                End If
                If f.Spalte < 1 OrElse f.Spalte > t.Spalten Then
                    probleme.Add($"FEHLER: Favorit auf {key}: Spalte außerhalb 1..{t.Spalten}.")
                End If
            End If
            If f.IstSpezial() Then
                ValidateSpezialToken(f.Szenario, probleme)
            Else
                ' An empty scenario is accepted and not looked up.
                If Not String.IsNullOrEmpty(f.Szenario) AndAlso SzenarioById(f.Szenario) Is Nothing Then
                    probleme.Add($"FEHLER: Favorit auf {key} verweist auf unbekanntes Szenario '{f.Szenario}'.")
                End If
            End If
        Next

        Return probleme
    End Function

    Private Sub ValidateSpezialToken(token As String, probleme As List(Of String))
        ' Checked before the Select so that any "$T..." token never reaches the unknown-token
        ' branch.
        If token.StartsWith("$T") Then
            Dim nr = token.Substring(2)
            If TabByNummer(nr) Is Nothing Then
                probleme.Add($"WARNUNG: Tabwechsel-Token '{token}' verweist auf unbekannten Tab '{nr}'.")
            End If
            Return
        End If
        Select Case token
            ' Bare "$P" is a known token; only "$P" followed by a programme name is checked
            ' against the list.
            Case "$XI", "$XA", "$P"
                ' bekannt
            Case Else
                If token.StartsWith("$P") Then
                    Dim prog = token.Substring(2)
                    ' An empty programme list means no external list, so every programme name is
                    ' accepted.
                    If Sirenenprogramme.Count > 0 AndAlso
                       Not Sirenenprogramme.Any(Function(p) String.Equals(p, prog, StringComparison.OrdinalIgnoreCase)) Then
                        probleme.Add($"WARNUNG: Sirenenprogramm-Token '{token}' nicht in TSE_Programme.csv gefunden.")
                    End If
                Else
                    probleme.Add($"WARNUNG: Unbekanntes Spezial-Token '{token}'.")
                End If
        End Select
    End Sub

    ''' <summary>Grobe Formprüfung für GSSI-Tokens ("484$BA34", "484&1" o.ae.).</summary>
    Private Shared Function GssiTokenOk(token As String) As Boolean
        ' Example: "484$BA34" gives basis "484" and 1 to 4 hex digits "BA34"; "484&1" needs digits
        ' after "&".
        If String.IsNullOrEmpty(token) Then Return False
        Dim basis = token
        Dim extra = ""
        ' "$" is tested first, so a token holding both separators is checked only in the "$" form.
        If token.Contains("$") Then
            Dim parts = token.Split("$"c)
            basis = parts(0)
            extra = parts(1)
            If extra.Length < 1 OrElse extra.Length > 4 OrElse Not extra.All(AddressOf Uri.IsHexDigit) Then
                Return False
            End If
        ElseIf token.Contains("&") Then
            Dim parts = token.Split("&"c)
            basis = parts(0)
            extra = parts(1)
            If extra = "" OrElse Not extra.All(AddressOf Char.IsDigit) Then Return False
        End If
        ' Without a separator the whole token must be digits; an empty basis is refused.
        Return basis <> "" AndAlso basis.All(AddressOf Char.IsDigit)
    End Function

End Class
