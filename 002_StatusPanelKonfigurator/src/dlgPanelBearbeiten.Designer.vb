Partial Class dlgPanelBearbeiten
    Inherits System.Windows.Forms.Form

    Private txtIssi As TextBox
    Private lblIssiName As Label
    Private txtText As TextBox
    Private cmbLink As ComboBox
    Private numFontText As NumericUpDown
    Private numFontStatus As NumericUpDown
    Private chkFore As CheckBox
    Private btnFore As Button
    Private chkBack As CheckBox
    Private btnBack As Button
    Private cmbAusrichtung As ComboBox
    Private numColSpan As NumericUpDown
    Private numRowSpan As NumericUpDown
    Private lstZusatz As ListBox

End Class
