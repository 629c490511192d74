' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports SharpDX

Namespace Ab3d.DirectX
    ''' <summary>
    ''' Renderer extensions on WPF objects.
    ''' </summary>
    Public Module Extensions

        ''' <summary>
        ''' Attaches a renderer setting to a WPF 3D object. Nothing is rendered here, so the setting
        ''' is not kept.
        ''' </summary>
        <Extension>
        Public Sub SetDXAttribute(target As DependencyObject, attributeType As DXAttributeType, attributeValue As Object)
        End Sub

        <Extension>
        Public Function ToColor4(color As System.Windows.Media.Color) As Color4
            Return New Color4(color.R / 255.0F, color.G / 255.0F, color.B / 255.0F, color.A / 255.0F)
        End Function

    End Module
End Namespace
