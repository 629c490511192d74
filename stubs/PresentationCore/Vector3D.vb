' Stands in, at run time only, for System.Windows.Media.Media3D.Vector3D of WPF's PresentationCore,
' which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' A direction in 3D space; here the axis of an AxisAngleRotation3D.
    ''' </summary>
    Public Structure Vector3D

        Friend _x As Double
        Friend _y As Double
        Friend _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

    End Structure
End Namespace
