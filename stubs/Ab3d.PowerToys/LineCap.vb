' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.Common.Models
    ''' <summary>
    ''' The shape drawn at the end of a line.
    ''' </summary>
    Public Enum LineCap
        ArrowAnchor
    End Enum
End Namespace
