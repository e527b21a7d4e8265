''' <summary>
''' Editors are given a KonfigModell, write their values into it and reload their display from it.
''' </summary>
Public Interface IEditor
    Sub SetModel(model As KonfigModell)
    Sub ApplyToModel()
    Sub RefreshFromModel()
End Interface
