Imports ZENLETIX.Logging

Namespace InputTriggers.Actions

    ''' <summary>
    ''' Answers the motor stop OSC pattern by soft-stopping the motor resolved from the parameter,
    ''' then reporting the outcome as an OSC response.
    ''' </summary>
    Public Class StopMotorAction
        Inherits BaseMotorAction

        Public Sub New(stagehandManager As IStagehandManager)
            MyBase.New(stagehandManager)
            ' Set after the base constructor runs, so this stop pattern is the value the action
            ' keeps.
            _oscAddressPattern = OSCAddressDictionary.MOTOR_STOP_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            ' GetMotor is outside the Try; only a SoftStop failure yields "Failed to stop".
            Dim motor = GetMotor(param)
            Try
                ActivityLog.LogInfo("Stop Motor OSC", $"Stopping motor")
                motor.SoftStop()
            Catch ex As Exception
                ' The exception details go nowhere else, so this text is the only failure signal
                ' returned.
                Return New Responses.OSCResponseMessage(False, "Failed to stop")
            End Try
            ' A successful stop carries an empty message.
            Return New Responses.OSCResponseMessage(True, "")
        End Function

    End Class


End Namespace
