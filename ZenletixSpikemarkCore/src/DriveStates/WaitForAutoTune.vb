' Polls the drive's auto-tune register until it reports a finishing value, then records the
' outcome and passes control to the BeginFinishAutoTune state. AutoTune sends two register writes
' followed by a read of AUTO_TUNE. Each response to that read either ends the wait or reissues the
' same three requests, so polling advances one response at a time.
Imports Zenletix.Logging

Namespace DriveStates
Public Class WaitForAutoTune
    Inherits BaseDriveState

    Public Sub New(drive As Drive)
        MyBase.New(drive)
    End Sub


    Public Overrides Sub AutoTune()
        _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.NET_MODE}")
        _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.DRIVE_CONTROL},{MitsubishiValues.REVERSE_ROTATION}")
        _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.AUTO_TUNE},1")
    End Sub

    Public Overrides Sub HandleModbusResponseReturned(response As FastStatusModbusResponse)
        Dim requestedValue = response.RequestedRegister

        ' Responses for any other register are dropped without sending anything new, so only an
        ' AUTO_TUNE reply keeps the loop going.
        If (requestedValue <> MitsubishiModbusOffsets.AUTO_TUNE) Then
            Exit Sub
        End If

        ' Values 3 and 13 end as finished, and 8, 9 and 91 to 93 end with their error text; a
        ' reading of 92, for example, stores the 75% voltage message as AutotuneStatus.
        Select Case response.Register1Response()
            Case 3, 13
                TransitionToDone("Finished Auto Tuning")
                Exit Sub

            Case 8
                TransitionToDone("Error 8: Forced end")
                Exit Sub

            Case 9
                TransitionToDone("Error 9: Inverter protective function operation")
                Exit Sub

            Case 91
                TransitionToDone("Error 91: Current limit (stall prevention) function was activated")
                Exit Sub

            Case 92
                TransitionToDone("Error 92: Converter output voltage reached 75% of rated value")
                Exit Sub

            Case 93
                TransitionToDone("Error 93: A motor is not connected")
                Exit Sub

            Case Else
                ' Any other value, such as 2, is not final: the same requests as AutoTune go out
                ' again, and the next AUTO_TUNE reply is checked the same way.
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.NET_MODE}")
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.DRIVE_CONTROL},{MitsubishiValues.REVERSE_ROTATION}")
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.AUTO_TUNE},1")
        End Select
    End Sub

    ''' <summary>
    ''' The new state is assigned before its AutoTune is called, so the finishing sequence starts at
    ''' once; calling first would rerun this state's polling.
    ''' </summary>
    Private Sub TransitionToDone(msg As String)
        ActivityLog.LogInfo(Me, msg)
        _drive.AutotuneStatus = msg
        _drive.State = _drive.States(Drive.DriveStateEnum.BeginFinishAutoTune)
        _drive.State.AutoTune()
    End Sub

    Public Overrides Function ToString() As String
        Return "Waiting For Auto Tune"
    End Function
End Class
End Namespace
