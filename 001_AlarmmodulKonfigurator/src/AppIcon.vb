Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Zentrale Anwendungs-Icon-Verwaltung in VB.NET.
''' Zugriff über AppIcon.Value bzw. AppIcon.Apply(form).
''' </summary>
Public Module AppIcon
    Private _icon As Icon

    ''' <summary>Aus eingebetteter Ressource "Tower.ico" geladen.</summary>
    Public ReadOnly Property Value As Icon
        Get
            ' Loaded on first access and then cached. If loading fails, _icon stays Nothing
            ' and the next access tries again.
            If _icon Is Nothing Then
                Try
                    Using s = [Assembly].GetExecutingAssembly().GetManifestResourceStream("Tower.ico")
                        If s IsNot Nothing Then
                            _icon = New Icon(s)
                        End If
                    End Using
                Catch
                End Try
            End If
            Return _icon
        End Get
    End Property

    ''' <summary>Setzt das Icon auf das übergebene Fenster.</summary>
    Public Sub Apply(form As Form)
        Dim ico = Value
        ' Without an icon, the form keeps its default icon and no error is raised.
        If ico IsNot Nothing AndAlso form IsNot Nothing Then
            form.Icon = ico
        End If
    End Sub
End Module
