''' <summary>
''' Gemeinsames Muster aller Editor-UserControls. Editoren halten KEINE eigene
''' Kopie des Modells; sie arbeiten direkt auf dem von der App gehaltenen Modell:
'''   SetModel(model)    - zeigt den aktuellen Inhalt an
'''   RefreshFromModel() - baut die Anzeige neu auf (nach externer Aenderung,
'''                        z. B. Umsortierung durch einen anderen Editor)
'''   ApplyToModel()     - uebernimmt UI-Eingaben ins Modell (vor Speichern)
''' </summary>
Public Interface IEditor
    ''' <summary>
    ''' Editors share the app's model: call ApplyToModel before saving, and RefreshFromModel after
    ''' another editor changes it.
    ''' </summary>
    Sub SetModel(model As KonfigModell)
    Sub ApplyToModel()
    Sub RefreshFromModel()
End Interface
