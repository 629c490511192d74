' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.Cameras
    ''' <summary>
    ''' When a camera adds its own light to the scene.
    ''' </summary>
    Public Enum ShowCameraLightType
        Always
    End Enum
End Namespace
