' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Runtime.CompilerServices
Imports System.Windows

Namespace Ab3d
    ''' <summary>
    ''' Gives 3D objects (visuals and models, which have no Name of their own) a name.
    ''' </summary>
    Public Module Extensions

        Private ReadOnly NameProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Name", GetType(String), GetType(Extensions))

        <Extension>
        Public Sub SetName(target As DependencyObject, name As String)
            target.SetValue(NameProperty, name)
        End Sub

        <Extension>
        Public Function GetName(target As DependencyObject) As String
            Return CStr(target.GetValue(NameProperty))
        End Function

    End Module
End Namespace
