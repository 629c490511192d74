' Plain data holder for one tracked object: a fixed id, a name, x/y/z triples for position, speed,
' orientation, acceleration and target position, and a validity value. Each Set method assigns one
' whole triple in a single call, with no validation or change notification.
Namespace PosiStageNet
Public Class Tracker
    Public Sub New(ByVal id As UInt16)
        ' The one-argument constructor gives the tracker the default name "Motor".
        Me.New(id, "Motor")
    End Sub

    Public Sub New(ByVal id As UInt16, ByVal trackerName As String)
        ' _ID is the backing field of the read-only ID property, so the id can be assigned only
        ' during construction.
        _ID = id
        Name = trackerName
    End Sub

    Public Property Name As String
    Public ReadOnly Property ID As UInt16
    Public Property PositionX As Single
    Public Property PositionY As Single
    Public Property PositionZ As Single
    Public Property SpeedX As Single
    Public Property SpeedY As Single
    Public Property SpeedZ As Single
    Public Property OrientationX As Single
    Public Property OrientationY As Single
    Public Property OrientationZ As Single
    Public Property AccelerationX As Single
    Public Property AccelerationY As Single
    Public Property AccelerationZ As Single
    Public Property TargetPositionX As Single
    Public Property TargetPositionY As Single
    Public Property TargetPositionZ As Single
    ''' <summary>
    ''' Validity starts at 1.0, while every other numeric property starts at 0.
    ''' </summary>
    Public Property Validity As Single = 1.0F


    Public Sub SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        PositionX = x
        PositionY = y
        PositionZ = z
    End Sub

    Public Sub SetSpeed(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        SpeedX = x
        SpeedY = y
        SpeedZ = z
    End Sub

    Public Sub SetOrientation(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        OrientationX = x
        OrientationY = y
        OrientationZ = z
    End Sub

    Public Sub SetAcceleration(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        AccelerationX = x
        AccelerationY = y
        AccelerationZ = z
    End Sub

    Public Sub SetTargetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        TargetPositionX = x
        TargetPositionY = y
        TargetPositionZ = z
    End Sub
End Class
End Namespace
