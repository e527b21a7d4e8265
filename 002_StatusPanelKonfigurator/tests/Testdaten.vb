' Die WinForms-Tests teilen sich die X-Anzeige und das aktuelle Verzeichnis.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Schreibt Konfigurationsordner fuer die Tests in ein neues Temp-Verzeichnis.</summary>
Module Testdaten

    ''' <summary>Ein Ordner mit allen sieben Dateien, die CsvIO.Load liest.</summary>
    Function KonfigOrdner() As String
        ' Each call creates a new random folder, and nothing here deletes it.
        Dim ordner = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(ordner, "CallOut"))
        Directory.CreateDirectory(Path.Combine(ordner, "Sirenen"))
        ' The header is written as the first line, followed by the data rows.
        Schreibe(ordner, CsvIO.FILE_TABS, CsvIO.HEADER_TABS, "1;4;3;Wache;#202040", "0;5;1;u;", "R/1;30;40;Rest;")
        Schreibe(ordner, CsvIO.FILE_PANELS, CsvIO.HEADER_PANELS,
                 "1001;;1;1;1;;;;;;S2;",
                 "0002001;;1;2;1;;150;;;;;",
                 "3001;;1;3;1;;;;;;;",
                 ";Frei\nText;1;1;4;$T0;5;900;#FFFFFF;#0000FF;AR;",
                 "1002;;0;1;1;;;;;;;1003;x;7;12")
        ' Both layouts: with the Permanent column, and without it (Klartext second).
        Schreibe(ordner, CsvIO.FILE_STATUSTEXTE, CsvIO.HEADER_STATUSTEXTE,
                 "8005;0;Anfahrt;3;;;#FFFF00;#000000;;;",
                 "3;Frei;F;Ok;;#00FF00;;;;",
                 "800a;Am Ziel;;;;;;;;")
        ' The data rows have more fields than this header names.
        Schreibe(ordner, CsvIO.FILE_ISSI, "ISSI;Klartext;OPTA;Bemerkung",
                 "1001;HLF 1;OPTA1;;;;;;;;;8005;01.12.2026 10:00",
                 "1002;RTW 2;;X$$RTW-Zwei;;;;;;;;8006;01.12.2026 11:00",
                 "01003;RTW 3;;;;;;;;;;800A;01.12.2026 12:00")
        ' The CallOut and Sirenen files sit in the subfolders created above.
        Schreibe(Path.Combine(ordner, "CallOut"), "TME_ISSI.csv", "ISSI;Kurz;Lang;x;TA", "2001;ME Meier;Melder Meier;;15")
        Schreibe(Path.Combine(ordner, "CallOut"), "TA.csv", "Nr;Klartext;Back;Fore;Def;Sig;Kurz", "15;Bereit;#00FF00;#000000;;;B")
        Schreibe(Path.Combine(ordner, "Sirenen"), "TSE_ISSI.csv", "ISSI;Name;Bemerkung", "3001;Sirene Markt;Dach")
        Return ordner
    End Function

    Sub Schreibe(ordner As String, datei As String, ParamArray zeilen As String())
        ' Writing with CsvIO.Enc keeps the bytes in the encoding CsvIO reads.
        File.WriteAllLines(Path.Combine(ordner, datei), zeilen, CsvIO.Enc)
    End Sub

    ''' <summary>Alle Controls unterhalb von c, in Baumreihenfolge.</summary>
    Function Alle(Of T As Control)(c As Control) As List(Of T)
        ' Recurses depth-first: each child is listed before its own descendants, and c itself is
        ' never included.
        Dim liste As New List(Of T)
        For Each kind As Control In c.Controls
            If TypeOf kind Is T Then liste.Add(DirectCast(kind, T))
            liste.AddRange(Alle(Of T)(kind))
        Next
        Return liste
    End Function

End Module
