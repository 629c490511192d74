' Overwrites a motor's current position with the number from an OSC message, logs the old and new
' values, and replies with the position the motor then holds, or with a failure message.
Imports ZENLETIX.Logging

Namespace InputTriggers.Actions

    Public Class SetMotorPositionAction
        Inherits BaseMotorAction

        Public Sub New(stagehandManager As IStagehandManager)
            MyBase.New(stagehandManager)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_POSITION_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            ' GetMotor sits outside the Try, so an exception it raises is not turned into the
            ' Invalid Position reply.
            Dim motor = GetMotor(param)
            Try
                Dim newPos = DirectCast(param, ActionData).Data
                ' The old value is captured before assignment so the log entry can show both sides
                ' of the reset.
                Dim oldPos = motor.Position.Value
                motor.Position.Value = newPos
                ActivityLog.LogInfo("Reset Position OSC", $"Old position: {oldPos} New position: {newPos}")
            Catch ex As Exception
                Return New Responses.OSCResponseMessage(False, "Invalid Position")
            End Try

            Return New Responses.OSCResponseMessage(True, "") With {.Data = motor.Position.Value}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function
    End Class

End Namespace
