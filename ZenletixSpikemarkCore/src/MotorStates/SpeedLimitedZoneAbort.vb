Namespace MotorStates
''' <summary>
''' Fault state held while the speed limited zone abort input is Activated. Any other switch value
''' counts as cleared.
''' </summary>
Public Class SpeedLimitedZoneAbort
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub


    Public Overrides Sub SlzAbortChanged()
        If _motor.Faults.SlzAbort <> Stagehand.SwitchState.Activated Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    ''' <summary>
    ''' Manual mode, jogs and loads first fall back out of this fault. The request is then replayed
    ''' on whichever state the fallback chose, which may be another fault.
    ''' </summary>
    Public Overrides Sub BeginManualMode()
        FallBackToFaultedOrIdle(Me)
        Motor.State.BeginManualMode()
    End Sub

    ''' <summary>
    ''' Load up the easy group jog if appropriate
    ''' </summary>
    ''' <param name="direction">"FRWD" or "RVRS"</param>
    ''' <param name="accel">False for "NAME", True for "FAST". Maps directly to an Enum on the SHC</param>
    Public Overrides Sub BeginGroupJog(direction As Integer, accel As Double)
        FallBackToFaultedOrIdle(Me)
        Motor.State.BeginGroupJog(direction, accel)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "SpeedLimitedZoneAbort"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Speed limited zone abort"
    End Function

    Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
        FallBackToFaultedOrIdle(Me)
        Motor.State.BeginVelocityJog(direction, accel)
    End Sub

    Public Overrides Sub BeginLoadMovement(move As Movements.Movement)
        FallBackToFaultedOrIdle(Me)
        Motor.State.BeginLoadMovement(move)
    End Sub

End Class
End Namespace
