' Axis of motion for PosiStageNet: X, Y and Z cover the three spatial directions.
Imports System.Xml.Serialization

Namespace PosiStageNet
	Public Enum MotionDirection
        ''' <summary>Left/Right</summary>
        X
        ''' <summary>Forward/Backward</summary>
        Y
        ''' <summary>Up/Down</summary>
        Z
    End Enum
End Namespace
