Namespace DriveStates
    ''' <summary>
    ''' Base of the drive states. Drive passes every public action to its current state. Here an
    ''' action starts its sequence from the beginning (detect, faults, reset, read, write, log
    ''' stats); the Begin states override the action they carry out, and states that must not be
    ''' interrupted override it with an empty body. Drive answers reach HandleModbusResponseReturned.
    ''' </summary>
    Public MustInherit Class BaseDriveState
        ''' <summary>
        ''' The motor controller reports this in ModbusReg1 while it has no drive answer to report,
        ''' that is, when it is ready for the next request. The signed form is the same 16 bits.
        ''' </summary>
        Public Const UNSIGNED_READY_FOR_NEXT_RESPONSE As Integer = 65535
        Public Const SIGNED_READY_FOR_NEXT_RESPONSE As Integer = -1
        ''' <summary>
        ''' Values from here up are controller codes, not register contents: the drive did not
        ''' answer or refused the request.
        ''' </summary>
        Public Const INVALID_RESPONSE_RANGE As Integer = 65000
        ''' <summary>
        ''' Code reported when the drive did not answer a request in time.
        ''' </summary>
        Public Const NO_DRIVE_RESPONSE As Integer = 65001
        ''' <summary>
        ''' Code reported when the drive refused a request (for example an unknown register).
        ''' </summary>
        Public Const DRIVE_EXCEPTION_RESPONSE As Integer = 65002

        Protected ReadOnly _drive As Drive

        Public Sub New(drive As Drive)
            _drive = drive
        End Sub

        Public Overridable Sub DetectDrive()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectDrive)
            _drive.State.DetectDrive()
        End Sub

        Public Overridable Sub DetectFaults()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectFaults)
            _drive.State.DetectFaults()
        End Sub

        Public Overridable Sub Reset()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginReset)
            _drive.State.Reset()
        End Sub

        Public Overridable Sub ReadParameter()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginReadBaseFrequency)
            _drive.State.ReadParameter()
        End Sub

        Public Overridable Sub WriteParameters()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginWriteCommonParameters)
            _drive.State.WriteParameters()
        End Sub

        Public Overridable Sub LogStats()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginLogStats)
            _drive.State.LogStats()
        End Sub

        Public Overridable Sub Undetectable()
            _drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable
            _drive.State = _drive.States(Drive.DriveStateEnum.Undetectable)
        End Sub

        ''' <summary>
        ''' Only Idle starts a parameter clear.
        ''' </summary>
        Public Overridable Sub ClearParams()
        End Sub

        ''' <summary>
        ''' Only BeginWriteParamSet writes a parameter set.
        ''' </summary>
        Public Overridable Sub LoadParameterSet()
        End Sub

        ''' <summary>
        ''' Auto tuning is reached through WriteParameters with Drive.IsAutoTuning set; only the tuning
        ''' states act on this.
        ''' </summary>
        Public Overridable Sub AutoTune()
        End Sub

        ''' <summary>
        ''' A state that waits for nothing ignores the drive's answers.
        ''' </summary>
        Public Overridable Sub HandleModbusResponseReturned(response As FastStatusModbusResponse)
        End Sub

        ''' <summary>
        ''' The answer's value as the 16-bit unsigned number the drive sent, so -1 becomes 65535.
        ''' </summary>
        Protected Shared Function UnsignedResponse(response As FastStatusModbusResponse) As Integer
            If response.Register1Response < 0 Then
                Return response.Register1Response + 65536
            End If
            Return response.Register1Response
        End Function

        Protected Shared Function IsReadyResponse(response As FastStatusModbusResponse) As Boolean
            Return response.Register1Response = SIGNED_READY_FOR_NEXT_RESPONSE Or response.Register1Response = UNSIGNED_READY_FOR_NEXT_RESPONSE
        End Function
    End Class
End Namespace
