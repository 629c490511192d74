''' <summary>
''' Speed settings of a motor group: its default speed and acceleration, its maximum and its jog
''' range apply to the group's own moves and jogs. A separate type so that listeners can tell a
''' group's speed changes from a motor's.
''' </summary>
Public Class GroupSpeed
    Inherits Speed

    Public Sub New(ByVal group As MotorGroup, ByVal state As GetState)
        MyBase.New(group, state)
    End Sub

End Class
