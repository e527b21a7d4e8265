''' <summary>
''' Four panel kinds with explicit integer values from 0 to 3.
''' </summary>
Public Enum PanelArt
    Fahrzeug = 0
    Melder = 1
    Sirene = 2
    Textfeld = 3
End Enum
