Namespace MotorStates
    ''' <summary>
    ''' Percent-jog state with the motor held still. A speed change is turned into a direction and
    ''' passed to the base change-speed logic. Auto mode and soft stop abort the motion, and the end
    ''' of auto mode hands off to the base idle-or-faulted transition.
    ''' </summary>
    Public Class PercentJogStopped
        Inherits ManualMotionStopBase

        Public Sub New(motor As Motor)
            MyBase.New(motor)
            Me.MotionTrait = New MotionTraits.ManualPercentJogTrait(motor)
        End Sub

        Public Overrides Sub BeginManualSpeed(speed As Integer)
            ' The direction comes from the speed. Above 128 gives 1, exactly 128 gives -1, and
            ' below 128 gives 0; for example 200 gives 1, 128 gives -1 and 40 gives 0.
            Dim direction As Integer = If(speed > 128, 1, 0)
            direction = If(speed = 128, -1, direction)
            ' Negative speeds are raised to 0. A zero result sends the original speed to whichever
            ' state the motor is in now.
            If MyBase.BeginChangeSpeed(direction, Math.Max(speed, 0)) = 0 Then
                Me._motor.State.BeginManualSpeed(speed)
            End If
        End Sub

        Public Overrides Sub EndManualSpeed()
            MyBase.EndChangeSpeed()
        End Sub

        Public Overrides Sub BeginAutoMode()
            MyBase.AbortMotion()
        End Sub

        Public Overrides Sub EndAutoMode()
            ' Unlike the moving percent-jog states, this one also leaves auto mode through the
            ' base transition.
            MyBase.TransitionToIdleOrFaulted()
        End Sub
        Public Overrides Sub BeginSoftStop()
            MyBase.AbortMotion()
            SetMotorState(MotorState.MotorStateEnum.SoftStopping)
            Me._motor.DetailStatus.SetTrajectoryToIncomplete()
        End Sub

        ''' <summary>
        ''' Position-error reports are ignored while stopped in percent jog.
        ''' </summary>
        Public Overrides Sub ExcessivePositionError()
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(PercentJogStopped)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Percent jog stopped"
        End Function
    End Class
End Namespace
