' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' Base of the solid shapes: the materials they would be drawn with. Material is a dependency
    ''' property because the XAML binds it.
    ''' </summary>
    Public MustInherit Class BaseModelVisual3D
        Inherits BaseVisual3D

        Public Shared ReadOnly MaterialProperty As DependencyProperty =
            DependencyProperty.Register("Material", GetType(Material), GetType(BaseModelVisual3D))

        Public Property Material As Material
            Get
                Return CType(GetValue(MaterialProperty), Material)
            End Get
            Set(value As Material)
                SetValue(MaterialProperty, value)
            End Set
        End Property

        Public Property BackMaterial As Material

        Public Property IsBackFaceVisible As Boolean

    End Class
End Namespace
