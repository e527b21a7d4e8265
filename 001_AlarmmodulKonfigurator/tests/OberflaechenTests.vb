''' <summary>
''' Exercises the WinForms side on a generated CallOut folder. The designer test checks that each
''' tab becomes a page titled "Name [Nummer]" whose TableLayoutPanel has the tab's columns and rows,
''' that the favourite buttons show the resolved label and colours, and that a rebuild disposes the
''' old pages. The main form test has frmMain load the folder from the current directory on start
''' and save it back.
''' </summary>
Public Class OberflaechenTests

    <Fact>
    Sub Designer_zeigt_je_Tab_eine_Seite_mit_den_Favoriten_in_ihren_Zellen()
        Dim m = CsvIO.Load(CallOutOrdner())
        Using d As New ucFavoritenDesigner()
            d.SetModel(m)
            d.RefreshFromModel()

            Dim seiten = Alle(Of TabControl)(d).Single().TabPages
            Assert.Equal({"Übersicht [M]", "Zweit [S2]"}, seiten.Cast(Of TabPage).Select(Function(p) p.Text))
            Dim raster = Alle(Of TableLayoutPanel)(seiten(0)).Single()
            Assert.Equal({3, 2}, {raster.ColumnCount, raster.RowCount})
            ' GetControlFromPosition takes a 0-based column and row, so favourite M/1/1 is at (0,
            ' 0) and M/2/3 at (2, 1).
            Dim brand = DirectCast(raster.GetControlFromPosition(0, 0), Button)
            Assert.Equal("Brand", brand.Text)
            Assert.Equal(Color.Yellow.ToArgb(), brand.BackColor.ToArgb())
            Assert.Equal(Color.Navy.ToArgb(), brand.ForeColor.ToArgb())
            Assert.Equal("Wechsel", raster.GetControlFromPosition(2, 1).Text)
            ' A cell without a favourite still holds a button, with empty text.
            Assert.Equal("", raster.GetControlFromPosition(1, 0).Text)

            ' A rebuild disposes the old pages with their grids.
            Dim alteSeite = seiten(0)
            d.RefreshFromModel()
            Assert.True(alteSeite.IsDisposed)
        End Using
    End Sub

    <Fact>
    Sub Hauptfenster_laedt_den_CallOut_Ordner_beim_Start_und_speichert_ihn()
        Dim ordner = CallOutOrdner()
        Dim vorher = Environment.CurrentDirectory
        ' frmMain's Load handler looks only at Environment.CurrentDirectory, so the directory must
        ' be set before Show and is restored in Finally.
        Environment.CurrentDirectory = ordner
        Try
            Using f As New frmMain()
                ' Show raises Load, which finds the CO_*.csv files and loads the folder.
                f.Show()
                Assert.EndsWith(ordner, f.Text)
                Dim seiten = Alle(Of TabControl)(f).Single().TabPages
                Assert.Equal(2, seiten.Count)
                Assert.Contains(Alle(Of Button)(seiten(0)), Function(b) b.Text = "Brand")

                ' Rebuilding while a cell has the focus, as after its dialog closes.
                Alle(Of Button)(seiten(0))(0).Focus()
                Assert.True(f.Speichern())
                For Each datei In {CsvIO.FILE_PRIO, CsvIO.FILE_TEXTE, CsvIO.FILE_TABS, CsvIO.FILE_SZENARIEN, CsvIO.FILE_FAVORITEN}
                    Assert.True(File.Exists(Path.Combine(ordner, datei & ".bak")), datei)
                Next
                ' Saving unchanged data keeps both favourites from the test folder.
                Assert.Equal(2, CsvIO.Load(ordner).Favoriten.Count)
            End Using
        Finally
            Environment.CurrentDirectory = vorher
        End Try
    End Sub

End Class
