''' <summary>
''' Reads and writes the five semicolon-separated configuration files of one folder, plus a list of
''' siren programs from a sibling folder. Load creates a KonfigModell bound to the folder and fills
''' each list through its own loader; Save writes each list back to the folder stored in that model.
''' All loaders share the same line filter and the Fld helper, so short rows simply get empty
''' fields. Each save first copies the old file to .bak and then rewrites it, header first, in code
''' page 1252.
''' </summary>
Public Module CsvIO

    ''' <summary>
    ''' Only the tabs, scenarios and favourites headers start with "#". The priority and text
    ''' headers are skipped by their loaders' own checks instead.
    ''' </summary>
    Public Const HEADER_PRIO As String = "Wert 0-15;Klartext;FarbeHintergrund;FarbeText"
    Public Const HEADER_TEXTE As String = "Text;Prios;FarbeHintergrund;FarbeText"
    Public Const HEADER_TABS As String = "#Nummer;Spalten;Zeilen;Name;FarbeHintergrund"
    Public Const HEADER_SZENARIEN As String = "#ID;Name;Text;Prio;GSSIliste;ISSIliste"
    Public Const HEADER_FAVORITEN As String =
        "#Tab;Zeile;Spalte;Szenario;Name;FarbeHintergrund;FarbeText;PrioOverride;TextOverride"

    Public Const FILE_PRIO As String = "CO_Prio.csv"
    Public Const FILE_TEXTE As String = "CO_Texte.csv"
    Public Const FILE_TABS As String = "CO_Tabs.csv"
    Public Const FILE_SZENARIEN As String = "CO_Szenarien.csv"
    Public Const FILE_FAVORITEN As String = "CO_Favoriten.csv"

    Public ReadOnly Property Enc As System.Text.Encoding
        Get
            ' The same code page 1252 is used for reading and writing, so umlauts survive a load
            ' followed by a save.
            Return System.Text.Encoding.GetEncoding(1252)
        End Get
    End Property

    Public Function Load(folder As String) As KonfigModell
        Dim m As New KonfigModell With {.Folder = folder}

        LoadPrio(m, IO.Path.Combine(folder, FILE_PRIO))
        LoadTexte(m, IO.Path.Combine(folder, FILE_TEXTE))
        LoadTabs(m, IO.Path.Combine(folder, FILE_TABS))
        LoadSzenarien(m, IO.Path.Combine(folder, FILE_SZENARIEN))
        LoadFavoriten(m, IO.Path.Combine(folder, FILE_FAVORITEN))

        ' Read last and kept apart from the other lists; KonfigModell.Validate uses it to check
        ' "$P" tokens.
        LoadSirenenprogramme(m, folder)

        Return m
    End Function

    Private Function ReadLines(path As String) As String()
        ' A missing file yields no lines, so its list stays empty instead of Load failing.
        If Not IO.File.Exists(path) Then Return New String() {}
        Return IO.File.ReadAllLines(path, Enc)
    End Function

    '''<summary> Liefert das i-te Feld getrimmt, sonst leer </summary>
    Private Function Fld(parts As String(), index As Integer) As String
        ' Missing trailing fields read as ""; for example "5;Hoch" asked for index 3 returns "".
        If index <= parts.Length - 1 Then
            Return parts(index).Trim()
        End If
        Return ""
    End Function

    Private Sub LoadPrio(m As KonfigModell, path As String)
        For Each zeile In ReadLines(path)
            ' Blank lines and lines beginning with "#", including the written headers of three
            ' files, are ignored.
            If String.IsNullOrWhiteSpace(zeile) OrElse zeile.StartsWith("#") Then Continue For

            Dim p = zeile.Split(";"c)
            Dim w As Integer
            ' Rows whose first field is not an integer are dropped. This also drops the written
            ' header, whose first field is "Wert 0-15".
            If Integer.TryParse(Fld(p, 0), w) Then
                m.Prioritaeten.Add(New CoPrio With {
                    .Wert = w,
                    .Klartext = Fld(p, 1),
                    .BackColor = HtmlColor.Parse(Fld(p, 2)),
                    .ForeColor = HtmlColor.Parse(Fld(p, 3))
                })
            End If
        Next
    End Sub

    Private Sub LoadTexte(m As KonfigModell, path As String)
        For Each zeile In ReadLines(path)
            If String.IsNullOrWhiteSpace(zeile) OrElse zeile.StartsWith("#") Then Continue For

            Dim p = zeile.Split(";"c)
            Dim text = Fld(p, 0)
            ' Rows with an empty text are dropped. The next check drops the header line, since
            ' HEADER_TEXTE has no "#"; it is recognised by "Text" and "Prios", compared
            ' case-insensitively.
            If text = "" Then Continue For
            ' Überspringt die Headerzeile falls vorhanden
            If String.Equals(text, "Text", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Fld(p, 1), "Prios", StringComparison.OrdinalIgnoreCase) Then Continue For

            m.Texte.Add(New CoText With {
                .Text = text,
                .Prios = Fld(p, 1),
                .BackColor = HtmlColor.Parse(Fld(p, 2)),
                .ForeColor = HtmlColor.Parse(Fld(p, 3))
            })
        Next
    End Sub

    Private Sub LoadTabs(m As KonfigModell, path As String)
        For Each zeile In ReadLines(path)
            If String.IsNullOrWhiteSpace(zeile) OrElse zeile.StartsWith("#") Then Continue For

            Dim p = zeile.Split(";"c)
            Dim nummer = Fld(p, 0)
            If nummer = "" Then Continue For

            ' Val reads the leading number and gives 0 for an empty or non-numeric field. The
            ' clamp then keeps columns and rows in 1..10; for example "" becomes 0 and then 1, and
            ' "12" becomes 10.
            Dim sp = ClampInt(CInt(Val(Fld(p, 1))), 1, 10)
            Dim ze = ClampInt(CInt(Val(Fld(p, 2))), 1, 10)

            m.Tabs.Add(New CoTab With {
                .Nummer = nummer,
                .Spalten = sp,
                .Zeilen = ze,
                .Name = Fld(p, 3),
                .BackColor = HtmlColor.Parse(Fld(p, 4))
            })
        Next
    End Sub

    Private Sub LoadSzenarien(m As KonfigModell, path As String)
        For Each zeile In ReadLines(path)
            If String.IsNullOrWhiteSpace(zeile) OrElse zeile.StartsWith("#") Then Continue For

            Dim p = zeile.Split(";"c)
            Dim id = Fld(p, 0)
            If id = "" Then Continue For

            Dim s As New CoSzenario With {
                .ID = id,
                .Name = Fld(p, 1),
                .Text = Fld(p, 2)
            }

            Dim prio = Fld(p, 3)
            ' An empty priority becomes -1, matching the saver, which writes negative priorities
            ' as an empty field.
            s.Prio = If(prio = "", -1, CInt(Val(prio)))

            ' SplitPlus trims entries and drops empty ones, so "484 + +485" gives "484" and "485".
            For Each g In SplitPlus(Fld(p, 4)) : s.GSSIList.Add(g) : Next
            For Each i In SplitPlus(Fld(p, 5)) : s.ISSIList.Add(i) : Next

            m.Szenarien.Add(s)
        Next
    End Sub

    Private Sub LoadFavoriten(m As KonfigModell, path As String)
        For Each zeile In ReadLines(path)
            If String.IsNullOrWhiteSpace(zeile) OrElse zeile.StartsWith("#") Then Continue For

            Dim p = zeile.Split(";"c)
            Dim tab = Fld(p, 0)
            If tab = "" Then Continue For

            ' Row and column are not clamped here; Val turns an empty field into 0. An empty or
            ' non-integer PrioOverride becomes Nothing.
            m.Favoriten.Add(New CoFavorit With {
                .Tab = tab,
                .Zeile = CInt(Val(Fld(p, 1))),
                .Spalte = CInt(Val(Fld(p, 2))),
                .Szenario = Fld(p, 3),
                .Name = Fld(p, 4),
                .BackColor = HtmlColor.Parse(Fld(p, 5)),
                .ForeColor = HtmlColor.Parse(Fld(p, 6)),
                .PrioOverride = ParseNullableInt(Fld(p, 7)),
                .TextOverride = Fld(p, 8)
            })
        Next
    End Sub

    Private Sub LoadSirenenprogramme(m As KonfigModell, calloutFolder As String)
        ' Any exception while locating or reading the siren file is swallowed, and the names added
        ' up to that point remain.
        Try
            Dim parent = IO.Directory.GetParent(calloutFolder)
            ' A root folder has no parent, so no siren list is read.
            If parent Is Nothing Then Return

            ' The siren file sits in a "Sirenen" folder beside the configuration folder, not
            ' inside it.
            Dim pfad = IO.Path.Combine(parent.FullName, "Sirenen", "TSE_Programme.csv")
            For Each zeile In ReadLines(pfad)
                If String.IsNullOrWhiteSpace(zeile) OrElse zeile.StartsWith("#") Then Continue For
                ' Only the first field of each row is taken as the program name.
                Dim name = zeile.Split(";"c)(0).Trim()
                ' Each name is added once, compared case-sensitively by Contains; blank names are
                ' skipped.
                If name <> "" AndAlso Not m.Sirenenprogramme.Contains(name) Then
                    m.Sirenenprogramme.Add(name)
                End If
            Next
        Catch
            ' Sirenen-Folder existiert nicht - egal
        End Try
    End Sub

    ' ===================================================================
    '  SPEICHERN (Backup nach .bak, alles in CP-1252)
    ' ===================================================================

    Public Sub Save(m As KonfigModell)
        ' Every list is written, even an empty one, which leaves only the header line. The files
        ' go one after another into the folder the model was loaded from.
        SavePrio(m, IO.Path.Combine(m.Folder, FILE_PRIO))
        SaveTexte(m, IO.Path.Combine(m.Folder, FILE_TEXTE))
        SaveTabs(m, IO.Path.Combine(m.Folder, FILE_TABS))
        SaveSzenarien(m, IO.Path.Combine(m.Folder, FILE_SZENARIEN))
        SaveFavoriten(m, IO.Path.Combine(m.Folder, FILE_FAVORITEN))
    End Sub

    Private Sub Backup(path As String)
        ' Overwrites any earlier .bak, so only the version from before the latest save is kept.
        If IO.File.Exists(path) Then IO.File.Copy(path, path & ".bak", True)
    End Sub

    Private Sub WriteAll(path As String, header As String, zeilen As IEnumerable(Of String))
        ' The backup has to come before the write, because WriteAllText replaces the file.
        Backup(path)
        Dim sb As New System.Text.StringBuilder()
        ' The header always comes first; on the next load the "#" headers are skipped as comments.
        sb.AppendLine(header)
        For Each z In zeilen
            sb.AppendLine(z)
        Next
        IO.File.WriteAllText(path, sb.ToString(), Enc)
    End Sub

    Private Sub SavePrio(m As KonfigModell, path As String)
        WriteAll(path, HEADER_PRIO, m.Prioritaeten.Select(Function(p) String.Join(";",
            {p.Wert.ToString(), p.Klartext,
             HtmlColor.ToHex(p.BackColor), HtmlColor.ToHex(p.ForeColor)})))
    End Sub

    Private Sub SaveTexte(m As KonfigModell, path As String)
        WriteAll(path, HEADER_TEXTE, m.Texte.Select(Function(t) String.Join(";",
            {t.Text, t.Prios, HtmlColor.ToHex(t.BackColor), HtmlColor.ToHex(t.ForeColor)})))
    End Sub

    Private Sub SaveTabs(m As KonfigModell, path As String)
        WriteAll(path, HEADER_TABS, m.Tabs.Select(Function(t) String.Join(";",
            {t.Nummer, t.Spalten.ToString(), t.Zeilen.ToString(), t.Name,
             HtmlColor.ToHex(t.BackColor)})))
    End Sub

    Private Sub SaveSzenarien(m As KonfigModell, path As String)
        WriteAll(path, HEADER_SZENARIEN, m.Szenarien.Select(Function(s) String.Join(";",
            {s.ID, s.Name, s.Text, If(s.Prio < 0, "", s.Prio.ToString()),
             s.GssiText(), s.IssiText()})))
    End Sub

    Private Sub SaveFavoriten(m As KonfigModell, path As String)
        WriteAll(path, HEADER_FAVORITEN, m.Favoriten.Select(Function(f) String.Join(";",
            {f.Tab, f.Zeile.ToString(), f.Spalte.ToString(), f.Szenario, f.Name,
             HtmlColor.ToHex(f.BackColor), HtmlColor.ToHex(f.ForeColor),
             If(f.PrioOverride.HasValue, f.PrioOverride.Value.ToString(), ""),
             f.TextOverride})))
    End Sub

    ' ===================================================================
    '  HILFSFUNKTIONEN
    ' ===================================================================

    Private Function SplitPlus(value As String) As IEnumerable(Of String)
        ' Splitting "" would give one empty entry; this return and the filter below keep such
        ' entries out.
        If String.IsNullOrEmpty(value) Then Return Enumerable.Empty(Of String)()
        Return value.Split("+"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
    End Function

    Private Function ParseNullableInt(value As String) As Integer?
        ' Whitespace and non-integer text both give Nothing rather than 0; for example "abc" gives
        ' Nothing and " 3 " gives 3.
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim i As Integer
        If Integer.TryParse(value.Trim(), i) Then Return i
        Return Nothing
    End Function

    Private Function ClampInt(value As Integer, min As Integer, max As Integer) As Integer
        ' Bounds are inclusive: with 1..10, 0 gives 1 and 11 gives 10.
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function

End Module
