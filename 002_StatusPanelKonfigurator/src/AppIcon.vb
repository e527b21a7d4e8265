' Loads the embedded Tower.ico resource on first access and caches it in a module field, so every
' form passed to Apply receives the same Icon instance.
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Liefert das eingebettete Anwendungs-Icon als System.Drawing.Icon.
''' Für .Designer-Code und Form.Icon zuweisbar.
''' </summary>
Public Module AppIcon
    Private _icon As Icon

    Public ReadOnly Property Value As Icon
        Get
            If _icon Is Nothing Then
                ' Read errors are swallowed and a missing resource leaves _icon as Nothing, so
                ' Value returns Nothing, the load is retried on the next access, and Apply leaves
                ' the form's icon unchanged.
                Try
                    Using st = Assembly.GetExecutingAssembly().GetManifestResourceStream("Tower.ico")
                        If st IsNot Nothing Then _icon = New Icon(st)
                    End Using
                Catch
                End Try
            End If
            Return _icon
        End Get
    End Property

    Public Sub Apply(form As Form)
        Dim ico = Value
        If ico IsNot Nothing AndAlso form IsNot Nothing Then
            form.Icon = ico
        End If
    End Sub
End Module
