' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A box with a material per face; a face without one uses FallbackMaterial.
    ''' </summary>
    Public Class MultiMaterialBoxVisual3D
        Inherits BaseVisual3D

        Public Property CenterPosition As Point3D

        Public Property Size As Size3D

        Public Property FallbackMaterial As Material

        Public Property TopMaterial As Material

        Public Property BottomMaterial As Material

        Public Property LeftMaterial As Material

        Public Property RightMaterial As Material

        Public Property FrontMaterial As Material

        Public Property BackMaterial As Material

    End Class
End Namespace
