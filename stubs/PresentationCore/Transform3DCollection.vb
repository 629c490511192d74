' Stands in, at run time only, for System.Windows.Media.Media3D.Transform3DCollection of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' The children of a Transform3DGroup, in the order added.
    ''' </summary>
    Public NotInheritable Class Transform3DCollection

        Friend ReadOnly _items As New List(Of Transform3D)

        Public Sub Add(value As Transform3D)
            _items.Add(value)
        End Sub

    End Class
End Namespace
