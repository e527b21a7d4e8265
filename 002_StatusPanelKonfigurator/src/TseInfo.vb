''' <summary>
''' Data holder for one terminal; all three strings default to empty.
''' </summary>
Public Class TseInfo

    ''' <summary>ISSI der TE.</summary>
    Public Property Issi As String = ""

    ''' <summary>Name der TE.</summary>
    Public Property Name As String = ""

    ''' <summary>Bemerkung.</summary>
    Public Property Bemerkung As String = ""

End Class
