Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Reads the motor poles register, which a D700 does not have. A non-zero answer makes the drive
    ''' an A-series (A700 until the model registers say otherwise); zero or no answer makes it a D700.
    ''' </summary>
    Public Class BeginDetectPoles
        Inherits BaseBeginDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub DetectDrive()
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsetsA800.MOTOR_POLES},1")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            If response.Register1Response > 0 Then
                _drive.DriveFamily = Drive.DriveFamilyEnum.A700
            Else
                _drive.DriveFamily = Drive.DriveFamilyEnum.D700
            End If
            _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectPoles)
        End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, "No poles register, taking the drive for a D700")
            _drive.DriveFamily = Drive.DriveFamilyEnum.D700
            _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectPoles)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Detect Poles"
        End Function
    End Class
End Namespace
