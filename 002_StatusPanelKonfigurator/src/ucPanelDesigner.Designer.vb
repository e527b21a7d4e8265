Partial Class ucPanelDesigner
    Inherits UserControl

    Private splMain As SplitContainer
    Private tcTabs As TabControl

    ' Seitliche Tab-Bearbeitungselemente.
    Private lblNummer As Label
    Private txtTabName As TextBox
    Private numSpalten As NumericUpDown
    Private numZeilen As NumericUpDown
    Private chkTabBack As CheckBox
    Private btnTabBack As Button
    Private lblInfo As Label

End Class
