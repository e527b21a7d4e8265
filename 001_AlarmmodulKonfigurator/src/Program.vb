' Sets up visual styles and text rendering, then runs frmMain's message loop until that form
' closes.
Imports System
Imports System.Windows.Forms

Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        ' Must run before any window is created, so it stays ahead of Application.Run.
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New frmMain())
    End Sub
End Module
