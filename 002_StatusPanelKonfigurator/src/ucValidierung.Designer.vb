Partial Class ucValidierung
    Inherits UserControl

    Private lvBefunde As ListView

End Class
