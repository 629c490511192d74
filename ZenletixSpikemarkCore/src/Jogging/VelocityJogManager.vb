' Jogs ungrouped motors by velocity instead of by manual mode or position steps. StartJog starts
' every motor in the direction taken from startSpeed at the motor's maximum speed.
' HandleNewJogSpeed turns each later speed into a velocity inside the motor's jogging range.
' StartJog and EndJog do not call the base versions, so no mode switching or increment resets
' happen here; they set the jogging flag and the stopwatch themselves.
Namespace Jogging
    Public Class VelocityJogManager
        Inherits MotorsJogManager

        Public Sub New(stagehandList As IdentityStagehandList)
            MyBase.New(stagehandList)
        End Sub

        Public Overrides Sub StartJog(startSpeed As Integer)
            SetIsJogging(True)
            JogStopWatch.Restart()

            With Me
                Dim direction As Integer = JogDirection(startSpeed)

                For Each motor In Motors
                    motor.StartVelocityJog(direction, motor.Speed.Max)
                Next
            End With
        End Sub

        Public Overrides Sub EndJog()
            For Each motor In Motors
                motor.EndVelocityJog()
            Next

            JogStopWatch.Stop()
            SetIsJogging(False)
        End Sub

        Public Overrides Sub HandleNewJogSpeed(newSpeed As Integer)
            For Each motor In Motors
                Dim nonLinearSpeed As Integer = motor.CalculateNonLinearSpeed(newSpeed)
                Dim velocitySpeed As Integer = JogVelocity(nonLinearSpeed)
                ' A speed of ZERO_SPEED gives exactly 0; any other speed passes through the
                ' motor's nonlinear curve and JogVelocity, then is remapped from 0–127 onto the
                ' motor's MinJoggingVelocity–MaxJoggingVelocity.
                Dim newVelocity As Double =
                    If(newSpeed = ZERO_SPEED,
                       0R,
                       Speed.RemapValueToNewRange(velocitySpeed,
                                                  0R,
                                                  127R,
                                                  motor.Speed.MinJoggingVelocity,
                                                  motor.Speed.MaxJoggingVelocity))

                ' The direction comes from the raw newSpeed, not from the computed velocity.
                motor.ChangeVelocityJogSpeed(JogDirection(newSpeed), newVelocity)
            Next
        End Sub
    End Class
End Namespace
