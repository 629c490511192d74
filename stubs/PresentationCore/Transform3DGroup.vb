' Stands in, at run time only, for System.Windows.Media.Media3D.Transform3DGroup of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' Applies its children one after the other, in the order they were added.
    ''' </summary>
    Public NotInheritable Class Transform3DGroup
        Inherits Transform3D

        Private ReadOnly _children As New Transform3DCollection

        Public ReadOnly Property Children As Transform3DCollection
            Get
                Return _children
            End Get
        End Property

        Friend Overrides Function TransformPoint(point As Point3D) As Point3D
            For Each child In _children._items
                point = child.Transform(point)
            Next
            Return point
        End Function

    End Class
End Namespace
