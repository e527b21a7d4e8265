Partial Class ucTabellenEditor(Of T As {Class, New})
    Inherits UserControl

    Protected grid As DataGridView

End Class
