' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Common
    ''' <summary>
    ''' The unit axes.
    ''' </summary>
    Public NotInheritable Class Constants

        Public Shared ReadOnly XAxis As New Vector3D(1, 0, 0)

        Public Shared ReadOnly YAxis As New Vector3D(0, 1, 0)

        Public Shared ReadOnly ZAxis As New Vector3D(0, 0, 1)

    End Class
End Namespace
