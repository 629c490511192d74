Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Returns the drive's parameters to their factory values before a parameter set is written.
    ''' WaitForParameterClear then waits for the drive to finish.
    ''' </summary>
    Public Class BeginParameterClear
        Inherits BaseBeginDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub ClearParams()
            ActivityLog.LogInfo(Me, "Clearing drive parameters")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.PARAMETER_CLEAR},{MitsubishiValues.PARAMETER_CLEAR_COMMAND}")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            _drive.State = _drive.States(Drive.DriveStateEnum.WaitForParamClear)
        End Sub

        ''' <summary>
        ''' A refused clear abandons the parameter set; nothing is written.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to clear parameters, response {response.Register1Response}")
            _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Parameter Clear"
        End Function
    End Class
End Namespace
