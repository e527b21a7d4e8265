Imports System.Windows.Forms

Partial Public Class dlgFavoritBearbeiten
    Inherits Form

    Private cmbSzenario As ComboBox
    Private txtName As TextBox
    Private chkBack As CheckBox
    Private btnBack As Button
    Private chkFore As CheckBox
    Private btnFore As Button
    Private cmbPrio As ComboBox
    Private txtTextOverride As TextBox

End Class
