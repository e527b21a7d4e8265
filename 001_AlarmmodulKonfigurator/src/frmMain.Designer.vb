Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Private designer As ucFavoritenDesigner

    Private lblStatus As ToolStripStatusLabel

End Class
