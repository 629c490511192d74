' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D

Namespace Ab3d.Cameras
    ''' <summary>
    ''' A camera that looks at TargetPosition from Distance, turned by Heading, Attitude and Bank.
    ''' It only holds the values; it moves no view.
    ''' </summary>
    Public Class TargetPositionCamera
        Inherits FrameworkElement

        Public Property TargetViewport3D As Viewport3D

        Public Property TargetPosition As Point3D

        Public Property RotationCenterPosition As Point3D

        Public Property Offset As Vector3D

        Public Property Heading As Double

        Public Property Attitude As Double

        Public Property Bank As Double

        Public Property Distance As Double

        Public Property ShowCameraLight As ShowCameraLightType

    End Class
End Namespace
