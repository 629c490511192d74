Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' First step of detection: reads the rated current, which every family has. Any answer proves a
    ''' drive is there; no answer leaves the drive Undetectable. A new Drive starts in this state
    ''' without a request sent; the first status from its motor controller sends it.
    ''' </summary>
    Public Class BeginDetectDrive
        Inherits BaseBeginDriveState

        Private _requestSent As Boolean = False

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub HandleModbusResponseReturned(response As FastStatusModbusResponse)
            If Not _requestSent Then
                If IsReadyResponse(response) Then
                    DetectDrive()
                End If
                Return
            End If
            MyBase.HandleModbusResponseReturned(response)
        End Sub

        Public Overrides Sub DetectDrive()
            _requestSent = True
            _drive.DriveFamily = Drive.DriveFamilyEnum.Sensing
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.RATED_CURRENT},1")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            _requestSent = False
            ActivityLog.LogInfo(Me, "Drive detected")
            _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectDrive)
        End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            _requestSent = False
            ActivityLog.LogInfo(Me, $"No drive answered ({response.Register1Response})")
            _drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable
            _drive.State = _drive.States(Drive.DriveStateEnum.Undetectable)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Detect Drive"
        End Function
    End Class
End Namespace
