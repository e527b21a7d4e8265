''' <summary>
''' Enables visual styles and turns off compatible text rendering before any window exists, then
''' runs frmMain.
''' </summary>
Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New frmMain())
    End Sub
End Module
