' Lists the six faces of a box for the orbit control.
Imports Zenletix.SpikemarkWPF.Controls.OrbitControl

Namespace Controls.OrbitControl
Public Enum OrbitalFace
        Top
        Bottom
        Left
        Right
        Front
        Back
    End Enum
End Namespace
