Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Private tcMain As TabControl

    Private designer As ucPanelDesigner
    Private panelsEditor As ucPanelsEditor
    Private tabsEditor As ucTabsEditor
    Private statusTexteEditor As ucStatusTexteEditor
    Private validierung As ucValidierung

    Private lblStatus As ToolStripStatusLabel

End Class
