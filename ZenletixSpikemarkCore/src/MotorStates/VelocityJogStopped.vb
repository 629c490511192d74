Namespace MotorStates
    ''' <summary>
    ''' Velocity-jog state with the motor held still. Speed changes go through the base change-speed
    ''' logic with a velocity-jog motion trait, and an abort stops the motion through the base.
    ''' </summary>
    Public Class VelocityJogStopped
        Inherits ManualMotionStopBase


        Public Sub New(motor As Motor)
            MyBase.New(motor)
            Me.MotionTrait = New MotionTraits.ManualVelocityJogTrait(motor)
        End Sub

        Public Overrides Sub BeginChangeVelocityJogSpeed(direction As Integer, newSpeed As Double)
            ' A zero result from the base sends the same direction and speed to whichever state
            ' the motor is in now, so the new current state decides.
            If MyBase.BeginChangeSpeed(direction, newSpeed) = 0 Then
                Me._motor.State.BeginChangeVelocityJogSpeed(direction, newSpeed)
            End If
        End Sub

        Public Overrides Sub EndChangeVelocityJogSpeed()
            MyBase.EndChangeSpeed()
        End Sub

        Public Overrides Sub AbortVelocityJog()
            ' Only the base abort runs here; no state change is made in this method.
            MyBase.AbortMotion()
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(VelocityJogStopped)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Velocity jog stopped"
        End Function
    End Class
End Namespace
