' Stands in, at run time only, for System.Windows.Media.Media3D.Point3D of WPF's PresentationCore,
' which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' A point in 3D space.
    ''' </summary>
    Public Structure Point3D

        Friend _x As Double
        Friend _y As Double
        Friend _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

    End Structure
End Namespace
