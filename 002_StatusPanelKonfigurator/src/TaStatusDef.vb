''' <summary>
''' One TA status value. Colours are optional and stay Nothing unless set; strings default to empty.
''' </summary>
Public Class TaStatusDef

    ''' <summary>Wert des TA-Status.</summary>
    Public Property Wert As Integer

    ''' <summary>Klartext-Bedeutung.</summary>
    Public Property Klartext As String = ""

    ''' <summary>Hintergrundfarbe des TA-Status.</summary>
    Public Property BackColor As Color?

    ''' <summary>Vordergrundfarbe des TA-Status.</summary>
    Public Property ForeColor As Color?

    ''' <summary>Kurztext der TA-Status-Definition.</summary>
    Public Property TextKurz As String = ""

End Class
