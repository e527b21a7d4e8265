''' <summary>
''' Plain data records for one configuration folder: priorities, texts, tabs, scenarios and
''' favourites. CsvIO fills them on load and writes them back on save. Colours are Color?, so a
''' record can have no colour of its own.
''' </summary>
Public Class CoPrio
    Public Property Wert As Integer
    Public Property Klartext As String = ""
    Public Property BackColor As Color?
    Public Property ForeColor As Color?
End Class

Public Class CoText
    Public Property Text As String = ""
    Public Property Prios As String = ""
    Public Property BackColor As Color?
    Public Property ForeColor As Color?
End Class

Public Class CoTab
    Public Property Nummer As String = ""
    Public Property Spalten As Integer = 3
    Public Property Zeilen As Integer = 6
    Public Property Name As String = ""
    Public Property BackColor As Color?
End Class

Public Class CoSzenario
    Public Property ID As String = ""
    Public Property Name As String = ""
    Public Property Text As String = ""
    ''' <summary>
    ''' -1 means no priority. The loader sets it for an empty field, and the saver writes any
    ''' negative value as an empty field.
    ''' </summary>
    Public Property Prio As Integer = -1
    Public Property GSSIList As New List(Of String)
    Public Property ISSIList As New List(Of String)

    ' Getrennt mit "+"
    Public Function GssiText() As String
        ' Joins with "+" so the loader's plus-split reads the same list back; for example
        ' {"1","2"} becomes "1+2".
        Return String.Join("+", GSSIList)
    End Function

    Public Function IssiText() As String
        Return String.Join("+", ISSIList)
    End Function
End Class

Public Class CoFavorit
    Public Property Tab As String = ""
    Public Property Zeile As Integer
    Public Property Spalte As Integer
    Public Property Szenario As String = ""  ' Spezial-Kommandos beginnen mit "$"
    Public Property Name As String = ""
    Public Property BackColor As Color?
    Public Property ForeColor As Color?
    ''' <summary>
    ''' Nothing means the favourite uses its scenario's priority; it is saved as an empty field.
    ''' </summary>
    Public Property PrioOverride As Integer?
    Public Property TextOverride As String = ""

    Public Function Clone() As CoFavorit
        Return New CoFavorit With {
            .Tab = Me.Tab, .Zeile = Me.Zeile, .Spalte = Me.Spalte,
            .Szenario = Me.Szenario, .Name = Me.Name,
            .BackColor = Me.BackColor, .ForeColor = Me.ForeColor,
            .PrioOverride = Me.PrioOverride, .TextOverride = Me.TextOverride
        }
    End Function

    '''<summary> Spezial-Kommandos beginnen mit $ </summary>
    Public Function IstSpezial() As Boolean
        ' The Nothing check keeps an unset Szenario from throwing; an empty string gives False.
        Return Szenario IsNot Nothing AndAlso Szenario.StartsWith("$")
    End Function
End Class
