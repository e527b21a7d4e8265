' Die WinForms-Tests teilen sich die X-Anzeige und das aktuelle Verzeichnis.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Schreibt CallOut-Ordner fuer die Tests in ein neues Temp-Verzeichnis.</summary>
Module Testdaten

    ''' <summary>Ein CallOut-Ordner mit allen fuenf CO_*.csv und ../Sirenen/TSE_Programme.csv.</summary>
    Function CallOutOrdner() As String
        ' A random name gives each call a fresh folder, so files written by one test never reach
        ' another.
        Dim wurzel = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim ordner = Path.Combine(wurzel, "CallOut")
        Directory.CreateDirectory(ordner)
        ' Load reads the siren programmes from this Sirenen folder beside CallOut.
        Directory.CreateDirectory(Path.Combine(wurzel, "Sirenen"))
        Schreibe(ordner, CsvIO.FILE_PRIO, CsvIO.HEADER_PRIO, "3;Mittel;#FFFF00;#000080", "1;Hoch;#FF0000;")
        Schreibe(ordner, CsvIO.FILE_TEXTE, CsvIO.HEADER_TEXTE, "Brand Wohnhaus;1+3;;")
        ' "12;x" gives an oversized column count and a non-numeric row count, to test clamping.
        Schreibe(ordner, CsvIO.FILE_TABS, CsvIO.HEADER_TABS, "M;3;2;Übersicht;#336699", "S2;12;x;Zweit;")
        Schreibe(ordner, CsvIO.FILE_SZENARIEN, CsvIO.HEADER_SZENARIEN,
                 "B1;Brand;Feuer;3; 484$BA34 + +100;1234", "R1;Rett;;;;")
        Schreibe(ordner, CsvIO.FILE_FAVORITEN, CsvIO.HEADER_FAVORITEN,
                 "M;1;1;B1;;;;;", "M;2;3;$TS2;Wechsel;#00FF00;;1;Über")
        Schreibe(Path.Combine(wurzel, "Sirenen"), "TSE_Programme.csv",
                 "#Programm;Text", "Probealarm;x", "Probealarm;y", "Warnung")
        Return ordner
    End Function

    Sub Schreibe(ordner As String, datei As String, ParamArray zeilen As String())
        ' Writes with CsvIO.Enc, so umlauts arrive as Load expects them.
        File.WriteAllLines(Path.Combine(ordner, datei), zeilen, CsvIO.Enc)
    End Sub

    ''' <summary>Alle Controls unterhalb von c, in Baumreihenfolge.</summary>
    Function Alle(Of T As Control)(c As Control) As List(Of T)
        Dim liste As New List(Of T)
        For Each kind As Control In c.Controls
            If TypeOf kind Is T Then liste.Add(DirectCast(kind, T))
            ' Depth first: each control comes before its children, then its later siblings.
            liste.AddRange(Alle(Of T)(kind))
        Next
        Return liste
    End Function

End Module
