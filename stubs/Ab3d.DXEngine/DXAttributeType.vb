' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.DirectX
    ''' <summary>
    ''' Renderer settings that can be attached to a WPF 3D object with SetDXAttribute.
    ''' </summary>
    Public Enum DXAttributeType
        LineDepthBias
        LineDynamicDepthBiasFactor
        SceneNodeCreatedAction
    End Enum
End Namespace
