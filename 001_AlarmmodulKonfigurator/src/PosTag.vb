''' <summary>
''' Position einer Rasterzelle im Favoriten-Designer (Tab-Nummer, Zeile und Spalte,
''' diese 1-basiert). Haengt als Tag an jedem Zellen-Button und dient beim
''' Drag &amp; Drop als Nutzlast.
''' </summary>
Public Class PosTag

    Public ReadOnly Property Tab As String
    Public ReadOnly Property Zeile As Integer
    Public ReadOnly Property Spalte As Integer

    Public Sub New(tab As String, zeile As Integer, spalte As Integer)
        Me.Tab = tab
        Me.Zeile = zeile
        Me.Spalte = spalte
    End Sub

End Class
