Namespace Simulation.Stagehand.Motor.States
''' <summary>
''' Manual mode: the axis runs at the manual speed, a byte with MotorSim.ZERO_MANUAL_SPEED (128) as
''' stop, FULL_FWD_MANUAL_SPEED as MotorSim.MaxSpeed forward and FULL_REV_MANUAL_SPEED as MaxSpeed
''' in reverse. AUTO_MODE leaves manual mode and stops the axis. Running into a speed-limited zone
''' faster than its limit aborts the motion.
''' </summary>
Public MustInherit Class ManualBase
    Inherits StateBase

    ''' <summary>
    ''' The manual speed byte last taken.
    ''' </summary>
    Protected _speed As Integer = MotorSim.ZERO_MANUAL_SPEED

    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    ''' <summary>
    ''' The speed byte, limited to 0..255.
    ''' </summary>
    Protected Shared Function ParseSpeed(value As String) As Integer
        Return Math.Max(MotorSim.FULL_REV_MANUAL_SPEED, Math.Min(MotorSim.FULL_FWD_MANUAL_SPEED, CInt(ParseNumber(value))))
    End Function

    Protected Sub SetMotorSpeed(speed As Integer)
        _speed = speed
    End Sub

    Public Overrides Function GetSpeed() As Double
        Dim fraction As Double = (_speed - MotorSim.ZERO_MANUAL_SPEED) / CDbl(MotorSim.FULL_FWD_MANUAL_SPEED - MotorSim.ZERO_MANUAL_SPEED)
        Return Math.Max(-1.0, Math.Min(1.0, fraction)) * _motorSim.MaxSpeed
    End Function

    Public Overrides Function ManualMode(params As String()) As String
        Return Acknowledge(params)
    End Function

    Public Overrides Function AutoMode(params As String()) As String
        _motorSim.State = New Idle(_motorSim)
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' At or past the forward zone position and faster forward than the zone allows: the axis
    ''' stops and the abort is reported until the next motion starts. A zone with speed 0 is off.
    ''' </summary>
    Protected Function CheckForwardSLZAbort() As Integer
        Dim velocity As Double = GetSpeed() * MotorSim.FIXED_POINT_ONE
        If _motorSim.SlzForwardSpeed <> 0 AndAlso _motorSim.ActualPosition >= _motorSim.SlzForwardPosition AndAlso velocity > Math.Abs(_motorSim.SlzForwardSpeed) Then
            Return AbortForSLZ()
        End If
        Return Stagehand.BooleanStatus.NO
    End Function

    Protected Function CheckReverseSLZAbort() As Integer
        Dim velocity As Double = GetSpeed() * MotorSim.FIXED_POINT_ONE
        If _motorSim.SlzReverseSpeed <> 0 AndAlso _motorSim.ActualPosition <= _motorSim.SlzReversePosition AndAlso -velocity > Math.Abs(_motorSim.SlzReverseSpeed) Then
            Return AbortForSLZ()
        End If
        Return Stagehand.BooleanStatus.NO
    End Function

    Private Function AbortForSLZ() As Integer
        _motorSim.WasSLZAbort = True
        _motorSim.State = New Idle(_motorSim)
        Return Stagehand.BooleanStatus.YES
    End Function
End Class
End Namespace
