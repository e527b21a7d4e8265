''' <summary>
''' TaStatus defaults to -1, so unset differs from a status of 0.
''' </summary>
Public Class TmeInfo

    ''' <summary>ISSI der FZ.</summary>
    Public Property Issi As String = ""

    ''' <summary>Kurzname der FZ.</summary>
    Public Property NameKurz As String = ""

    ''' <summary>Langname der FZ.</summary>
    Public Property NameLang As String = ""

    ''' <summary>TA-Status der FZ (Standard -1).</summary>
    Public Property TaStatus As Integer = -1

End Class
