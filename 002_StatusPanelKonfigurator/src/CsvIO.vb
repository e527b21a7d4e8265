' Reads a configuration folder of semicolon-separated files into one KonfigModell and writes part
' of it back. Load fills the model from seven files, and a missing file yields no rows. Save
' rewrites only the tabs, panels and status-text files, each after copying the old file to ".bak".
' All loaders share the Fld, IstDatenzeile and Val-based helpers, so short or malformed lines give
' empty or zero values instead of exceptions. Text fields are cleaned so that saving and reloading
' gives the same values.
Imports System.Globalization
Imports System.Text

Public Module CsvIO

    Public Const FILE_TABS As String = "StatusPanelTabs.csv"
    Public Const FILE_PANELS As String = "StatusPanel.csv"
    Public Const FILE_STATUSTEXTE As String = "StatusTexte.csv"
    Public Const FILE_ISSI As String = "ISSI.csv"

    ''' <summary>
    ''' Each header starts with "#" or with text that is not hex, so the loaders skip it when the
    ''' file is read back.
    ''' </summary>
    Public Const HEADER_TABS As String = "#Nummer;Spalten;Zeilen;Name;FarbeHintergrund"
    Public Const HEADER_PANELS As String = "#ISSI;Text;TabNr.;Zeile;Spalte;Link;SchriftgrName%;SchriftgrStatus%;FarbeText;FarbeHintergrund;Optionen;ISSI1;ISSI2;ISSI3;ISSI4;ISSI5;...;"
    Public Const HEADER_STATUSTEXTE As String = "Status Hex;Permanent 0/1;Klartext;Optional: FMS Statuskürzel;Optional: Antworttext;Optional: Antwort PID;FarbeHintergrund;FarbeText;SDS-Text-zu-Status;LIP-Abfrage bei Status (0/1);Audio-Datei abspielen"


    ''' <summary>
    ''' ParseDate tries this culture first and falls back to the invariant culture.
    ''' </summary>
    Private ReadOnly DeCulture As New CultureInfo("de-DE")

    Public ReadOnly Property Enc As Encoding
        Get
            ' Code page 1252 is used for both reading and writing, so characters such as umlauts
            ' round-trip unchanged.
            Return Encoding.GetEncoding(1252)
        End Get
    End Property

    ''' <summary>
    ''' Files that do not exist are read as zero lines, so a partial folder still gives a model,
    ''' with the matching collections left empty.
    ''' </summary>
    Public Function Load(folder As String) As KonfigModell
        Dim m As New KonfigModell With {.Folder = folder}
        LoadTabs(m, IO.Path.Combine(folder, FILE_TABS))
        LoadPanels(m, IO.Path.Combine(folder, FILE_PANELS))
        LoadStatusTexte(m, IO.Path.Combine(folder, FILE_STATUSTEXTE))
        LoadIssis(m, IO.Path.Combine(folder, FILE_ISSI))

        LoadTme(m, IO.Path.Combine(folder, "CallOut", "TME_ISSI.csv"))
        LoadTa(m, IO.Path.Combine(folder, "CallOut", "TA.csv"))
        LoadTse(m, IO.Path.Combine(folder, "Sirenen", "TSE_ISSI.csv"))

        Return m
    End Function

    Private Function ReadLines(path As String) As String()
        If Not IO.File.Exists(path) Then Return {}
        Return IO.File.ReadAllLines(path, Enc)
    End Function

    ''' <summary>
    ''' Returns "" for any index outside the array, so callers can read optional trailing columns
    ''' without checking the line length.
    ''' </summary>
    Private Function Fld(s As String(), index As Integer) As String
        If index >= 0 AndAlso index <= s.Length - 1 Then Return s(index)
        Return ""
    End Function

    ''' <summary>
    ''' Rejects null, lines of three characters or fewer, lines with no separator, and comment or
    ''' header lines starting with "#".
    ''' </summary>
    Private Function IstDatenzeile(line As String) As Boolean
        If line Is Nothing Then Return False
        If line.Length <= 3 Then Return False
        If Not line.Contains(";") Then Return False
        If line.StartsWith("#") Then Return False
        Return True
    End Function

    Private Function IsHexString(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        Return s.Trim().All(Function(c) System.Uri.IsHexDigit(c))
    End Function

    ''' <summary>
    ''' Upper-cases the value and left-pads it with zeros to at least four characters, so "a"
    ''' becomes "000A". Longer values are kept whole.
    ''' </summary>
    Private Function NormHex(s As String) As String
        Dim c = s.Trim().ToUpperInvariant()
        While c.Length < 4 : c = "0" & c : End While
        Return c
    End Function

    Private Function ParseDate(s As String) As Date
        ' A failed or empty parse returns Nothing, which for Date is its default value.
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim d As Date
        If Date.TryParse(s.Trim(), DeCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(s.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Private Function ClampInt(v As Integer, lo As Integer, hi As Integer) As Integer
        If v < lo Then Return lo
        If v > hi Then Return hi
        Return v
    End Function

    Private Sub LoadTabs(m As KonfigModell, path As String)
        For Each l In ReadLines(path)
            If Not IstDatenzeile(l) Then Continue For
            Dim f = l.Split(";"c)
            If f.Length < 4 Then Continue For
            ' A "#" at the start of a saved number would make the line look like a comment on
            ' reload. The same replacement is applied to panel Tab and Link values, so they still
            ' match tab numbers.
            Dim num = Fld(f, 0).Trim().Replace("/", "-").Replace("#", "-")
            If num = "" Then Continue For
            m.Tabs.Add(New SpTab With {
                .Nummer = num,
                .Spalten = ClampInt(CInt(Val(Fld(f, 1).Trim())), 1, 25),
                .Zeilen = ClampInt(CInt(Val(Fld(f, 2).Trim())), 1, 30),
                .Name = Fld(f, 3).Trim(),
                .BackColor = HtmlColor.Parse(Fld(f, 4).Trim())
            })
        Next
    End Sub

    Private Sub LoadPanels(m As KonfigModell, path As String)
        For Each l In ReadLines(path)
            If Not IstDatenzeile(l) Then Continue For
            Dim f = l.Split(";"c)
            If f.Length < 7 Then Continue For
            Dim p As New SpPanel With {
                .ISSI = Fld(f, 0).Trim(),
                .Text = Fld(f, 1).Replace("\n", vbCrLf),
                .Tab = Fld(f, 2).Trim().Replace("/", "-").Replace("#", "-"),
                .Zeile = CInt(Val(Fld(f, 3))),
                .Spalte = CInt(Val(Fld(f, 4))),
                .Link = Fld(f, 5).Trim().Replace("/", "-").Replace("#", "-"),
                .ForeColor = HtmlColor.Parse(Fld(f, 8).Trim()),
                .BackColor = HtmlColor.Parse(Fld(f, 9).Trim()),
                .Optionen = Fld(f, 10).Trim()
            }
            ' Values below 10, including empty or non-numeric ones, fall back to 100. Values above
            ' 800 are capped, so "5" becomes 100 and "900" becomes 800. PanelZeile writes 100 back
            ' as empty.
            p.FontScaleText = CInt(Val(Fld(f, 6).Trim()))
            If p.FontScaleText < 10 Then p.FontScaleText = 100
            If p.FontScaleText > 800 Then p.FontScaleText = 800
            p.FontScaleStatus = CInt(Val(Fld(f, 7).Trim()))
            If p.FontScaleStatus < 10 Then p.FontScaleStatus = 100
            If p.FontScaleStatus > 800 Then p.FontScaleStatus = 800
            ' Extra ISSIs start at column 11. A value counts only if it has at least two
            ' characters, all digits. That skips the trailing empty field and the "..." in the
            ' header, and the list stops at MaxZusatzIssis.
            For i = 11 To f.Length - 1
                Dim v = f(i).Trim()
                If v.Length > 1 AndAlso v.All(Function(c) Char.IsDigit(c)) AndAlso p.ZusatzIssis.Count < SpPanel.MaxZusatzIssis Then p.ZusatzIssis.Add(v)
            Next
            m.Panels.Add(p)
        Next
    End Sub

    Private Sub LoadStatusTexte(m As KonfigModell, path As String)
        For Each l In ReadLines(path)
            ' The "#" rule is not used here, because the header starts with "Status Hex", and
            ' IsHexString rejects that line on the next check.
            If l Is Nothing OrElse l.Length <= 3 OrElse Not l.Contains(";") Then Continue For
            Dim f = l.Split(";"c)
            If Not IsHexString(Fld(f, 0)) Then Continue For

            Dim permField As Boolean = False
            Dim fields As String()

            Dim p1 = Fld(f, 1).Trim()
            ' A 0/1/empty second column is taken to be the Permanent flag and is removed, so the
            ' remaining columns line up. For "3;1;Frei", Hex becomes "0003", Permanent becomes
            ' True and Klartext becomes "Frei".
            If p1 = "0" OrElse p1 = "1" OrElse p1 = "" Then
                permField = (p1 = "1")
                fields = {Fld(f, 0)}.Concat(f.Skip(2)).ToArray()
            Else
                ' Permanent-Spalte fehlt -> aktuelles Spaltenbild
                fields = f
                Dim hx = NormHex(Fld(f, 0))
                ' Without a flag column, Permanent is True only for this fixed set of normalized
                ' codes.
                permField = {"8003", "8004", "8005", "8006", "8008", "8009", "800A"}.Contains(hx)
            End If

            m.StatusTexte.Add(New StatusText With {.Hex = NormHex(Fld(fields, 0)), .Permanent = permField, .Klartext = Fld(fields, 1).Trim(), .FmsKuerzel = Fld(fields, 2).Trim(), .Antworttext = Fld(fields, 3).Trim(), .AntwortPID = Fld(fields, 4).Trim(), .BackColor = HtmlColor.Parse(Fld(fields, 5).Trim()), .ForeColor = HtmlColor.Parse(Fld(fields, 6).Trim()), .SdsText = Fld(fields, 7).Trim(), .LipAbfrage = Fld(fields, 8).Trim(), .AudioDatei = Fld(fields, 9).Trim()})
        Next
    End Sub

    Private Sub LoadIssis(m As KonfigModell, path As String)
        For Each l In ReadLines(path)
            If l Is Nothing OrElse Not l.Contains(";") OrElse l.StartsWith("#") Then Continue For
            Dim f = l.Split(";"c)
            Dim roh = Fld(f, 0).Trim()
            ' Skips a header row whose first cell is "ISSI". The first row for each normalized key
            ' wins and later duplicates are ignored.
            If roh = "" OrElse String.Equals(roh, "ISSI", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim k = KonfigModell.NormIssi(roh)
            If m.IssiMap.ContainsKey(k) Then Continue For

            m.IssiMap(k) = New IssiInfo With {
            .Issi = roh,
            .Klartext = Fld(f, 1).Trim(),
            .Opta = Fld(f, 2).Trim(),
            .Bemerkung = Fld(f, 3).Trim(),
            .StatusHex = Fld(f, 11).Trim().ToUpperInvariant(),
            .StatusZeit = ParseDate(Fld(f, 12))}
        Next
    End Sub

    Private Sub LoadTme(m As KonfigModell, path As String)
        For Each l In ReadLines(path)
            If l Is Nothing OrElse Not l.Contains(";") OrElse l.StartsWith("#") Then Continue For
            Dim f = l.Split(";"c)
            Dim roh = Fld(f, 0).Trim()
            If roh = "" OrElse String.Equals(roh, "ISSI", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim k = KonfigModell.NormIssi(roh)
            If m.TmeMap.ContainsKey(k) Then Continue For
            m.TmeMap(k) = New TmeInfo With {
            .Issi = roh,
            .NameKurz = Fld(f, 1).Trim(),
            .NameLang = Fld(f, 2).Trim(),
            .TaStatus = CInt(Val(Fld(f, 4).Trim()))}
        Next
    End Sub

    Private Sub LoadTa(m As KonfigModell, path As String)
        ' Nr Klartext BackColor(hex) ForeColor(hex) IsDefault SignalliereFMS FMSText_Kurz Audiofile IsSireneAusgeben ISSI …
        For Each l In ReadLines(path)
            If Not IstDatenzeile(l) Then Continue For
            Dim f = l.Split(";"c)
            Dim wert As Integer
            ' A first column that is not an integer, such as a header, skips the row. Only columns
            ' 0 to 3 and 6 are kept.
            If Not Integer.TryParse(Fld(f, 0).Trim(), wert) Then Continue For
            m.TaListe.Add(New TaStatusDef With {
            .Wert = wert,
            .Klartext = Fld(f, 1).Trim(),
            .BackColor = HtmlColor.Parse(Fld(f, 2).Trim()),
            .ForeColor = HtmlColor.Parse(Fld(f, 3).Trim()),
            .TextKurz = Fld(f, 6).Trim()})
        Next
    End Sub

    Private Sub LoadTse(m As KonfigModell, path As String)
        For Each l In ReadLines(path)
            If l Is Nothing OrElse Not l.Contains(";") OrElse l.StartsWith("#") Then Continue For
            Dim f = l.Split(";"c)
            Dim roh = Fld(f, 0).Trim()
            If roh = "" OrElse String.Equals(roh, "ISSI", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim k = KonfigModell.NormIssi(roh)
            ' The first row per normalized key wins, as in the other ISSI maps.
            If m.TseMap.ContainsKey(k) Then Continue For
            m.TseMap(k) = New TseInfo With {
            .Issi = roh, .Name = Fld(f, 1).Trim(), .Bemerkung = Fld(f, 2).Trim()}
        Next
    End Sub

    ''' <summary>
    ''' The ISSI, TME, TA and TSE data are loaded but never written.
    ''' </summary>
    Public Sub Save(m As KonfigModell)
        SaveTabs(m, IO.Path.Combine(m.Folder, FILE_TABS))
        SavePanels(m, IO.Path.Combine(m.Folder, FILE_PANELS))
        SaveStatusTexte(m, IO.Path.Combine(m.Folder, FILE_STATUSTEXTE))
    End Sub

    Private Sub Backup(path As String)
        ' Each save overwrites the previous ".bak", so only one backup level is kept.
        If IO.File.Exists(path) Then IO.File.Copy(path, path & ".bak", True)
    End Sub

    Private Sub WriteAll(path As String, header As String, zeilen As IEnumerable(Of String))
        Backup(path)
        Dim sb As New StringBuilder()
        sb.AppendLine(header)
        For Each z In zeilen : sb.AppendLine(z) : Next
        IO.File.WriteAllText(path, sb.ToString(), Enc)
    End Sub

    Private Function CsvZeile(ParamArray felder As String()) As String
        ' A ";" inside a value would split it into two columns, so it is stored as ",".
        Return String.Join(";", felder.Select(Function(f) f.Replace(";", ",")))
    End Function

    Private Sub SaveTabs(m As KonfigModell, path As String)
        ' Tab colours are written through HtmlColor.ToHex, the counterpart of the HtmlColor.Parse
        ' used when loading.
        WriteAll(path, HEADER_TABS, m.Tabs.Select(Function(t) CsvZeile(t.Nummer, t.Spalten.ToString(), t.Zeilen.ToString(), t.Name, HtmlColor.ToHex(t.BackColor))))
    End Sub

    Private Sub SavePanels(m As KonfigModell, path As String)
        Dim rows As New List(Of SpPanel)()
        ' Panels are written grouped in tab order. Panels whose Tab matches no tab are added at
        ' the end, so they are kept rather than dropped.
        For Each t In m.Tabs
            rows.AddRange(m.PanelsOfTab(t.Nummer))
        Next
        For Each p In m.Panels
            If m.TabByNummer(p.Tab) Is Nothing Then rows.Add(p)
        Next
        WriteAll(path, HEADER_PANELS, rows.Select(AddressOf PanelZeile))
    End Sub

    Private Function PanelZeile(p As SpPanel) As String
        ' CsvZeile stores a ";" as ",". Line breaks are stored as a literal \n, which loading
        ' turns back into CrLf.
        Dim txt = If(p.Text, "").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
        ' The default scale 100 is stored as empty. Loading maps empty back to 100.
        Dim groesseText = If(p.FontScaleText = 100, "", p.FontScaleText.ToString())
        Dim groesseStatus = If(p.FontScaleStatus = 100, "", p.FontScaleStatus.ToString())

        Dim sb As New StringBuilder()
        sb.Append(CsvZeile(p.ISSI, txt, p.Tab, p.Zeile.ToString(), p.Spalte.ToString(), p.Link, groesseText, groesseStatus, HtmlColor.ToHex(p.ForeColor), HtmlColor.ToHex(p.BackColor), p.Optionen))
        ' The line always ends with extra ISSIs or a lone ";", matching the trailing separator in
        ' HEADER_PANELS. Extra ISSIs are appended without the ";" replacement that CsvZeile
        ' applies.
        If p.ZusatzIssis.Count = 0 Then
            sb.Append(";")
        Else
            For Each issi In p.ZusatzIssis
                sb.Append(";").Append(issi)
            Next
        End If
        Return sb.ToString()
    End Function

    Private Sub SaveStatusTexte(m As KonfigModell, path As String)
        ' The Permanent column is always written as "1" or "0", so reloading takes the flag-column
        ' branch of LoadStatusTexte.
        WriteAll(path, HEADER_STATUSTEXTE, m.StatusTexte.Select(Function(s) CsvZeile(s.Hex, If(s.Permanent, "1", "0"), s.Klartext, s.FmsKuerzel, s.Antworttext, s.AntwortPID, HtmlColor.ToHex(s.BackColor), HtmlColor.ToHex(s.ForeColor), s.SdsText, s.LipAbfrage, s.AudioDatei)))
    End Sub

    Public Function TetracontrolLaeuft() As Boolean
        Try
            ' Any exception while listing processes is treated as "not running".
            Return Process.GetProcessesByName("TETRAcontrol").Length > 0
        Catch
            Return False
        End Try
    End Function

    Public Function IstKonfigOrdner(folder As String) As Boolean
        Try
            ' A folder counts as a configuration folder only if the panels file exists. An empty
            ' folder value, or a path that makes Path.Combine throw, gives False.
            Return folder <> "" AndAlso IO.File.Exists(IO.Path.Combine(folder, FILE_PANELS))
        Catch
            Return False
        End Try
    End Function
End Module
