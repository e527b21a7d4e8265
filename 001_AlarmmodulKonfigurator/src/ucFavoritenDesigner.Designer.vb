Partial Class ucFavoritenDesigner
    Inherits System.Windows.Forms.UserControl

    Private tcTabs As System.Windows.Forms.TabControl
    Private lblNummer As System.Windows.Forms.Label
    Private txtTabName As System.Windows.Forms.TextBox
    Private numSpalten As System.Windows.Forms.NumericUpDown
    Private numZeilen As System.Windows.Forms.NumericUpDown
    Private chkTabBack As System.Windows.Forms.CheckBox
    Private btnTabBack As System.Windows.Forms.Button
End Class
