''' <summary>
''' Plain data holder for one status definition. String properties start as empty strings, not
''' Nothing. Both colours stay unset until assigned, so readers must check HasValue.
''' </summary>
Public Class StatusText

    ''' <summary>Hex-Code des Status.</summary>
    Public Property Hex As String = ""

    ''' <summary>Status ist permanent.</summary>
    Public Property Permanent As Boolean

    ''' <summary>Klartext-Bedeutung des Status.</summary>
    Public Property Klartext As String = ""

    ''' <summary>FMS-Kürzel des Status.</summary>
    Public Property FmsKuerzel As String = ""

    ''' <summary>Antworttext.</summary>
    Public Property Antworttext As String = ""

    ''' <summary>PID der Antwort.</summary>
    Public Property AntwortPID As String = ""

    ''' <summary>Hintergrundfarbe.</summary>
    Public Property BackColor As Color?

    ''' <summary>Vordergrundfarbe.</summary>
    Public Property ForeColor As Color?

    ''' <summary>SDS-Text.</summary>
    Public Property SdsText As String = ""

    ''' <summary>LIP-Abfragetext.</summary>
    Public Property LipAbfrage As String = ""

    ''' <summary>Audio-Dateiname.</summary>
    Public Property AudioDatei As String = ""

End Class
