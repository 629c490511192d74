Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Reads the eight fault history registers. The faults found are shown in FaultMessage (latest
    ''' first) and each distinct one is added to FaultHistory against the current cue.
    ''' </summary>
    Public Class BeginDetectFaults
        Inherits BaseBeginDriveState

        Private Shared ReadOnly FaultRegisters As Integer() = {
            MitsubishiModbusOffsets.FAULT_HISTORY_1, MitsubishiModbusOffsets.FAULT_HISTORY_2,
            MitsubishiModbusOffsets.FAULT_HISTORY_3, MitsubishiModbusOffsets.FAULT_HISTORY_4,
            MitsubishiModbusOffsets.FAULT_HISTORY_5, MitsubishiModbusOffsets.FAULT_HISTORY_6,
            MitsubishiModbusOffsets.FAULT_HISTORY_7, MitsubishiModbusOffsets.FAULT_HISTORY_8}

        ''' <summary>
        ''' Fault codes read so far, by register.
        ''' </summary>
        Private ReadOnly _faultCodes As New Dictionary(Of Integer, Integer)

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        ''' <summary>
        ''' Clears codes left from any earlier pass, then sends all eight reads at once without
        ''' waiting. The answers come back one by one through ResponseReady and are matched by
        ''' RequestedRegister, not by the order they arrive in.
        ''' </summary>
        Public Overrides Sub DetectFaults()
            _faultCodes.Clear()
            For Each register As Integer In FaultRegisters
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{register},1")
            Next
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ' Keyed by register, so a repeated answer for the same register overwrites the earlier
            ' one instead of adding a second code.
            _faultCodes(response.RequestedRegister) = response.Register1Response
            ' The batch counts as done when the last listed register answers. Answers arriving
            ' after that reach EndDetectFaults, which drops them.
            If response.RequestedRegister = FaultRegisters.Last() Then
                SaveFaults()
                _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectFaults)
            End If
        End Sub

        ''' <summary>
        ''' The registers read before the failure are still recorded.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to read fault history register {response.RequestedRegister}")
            SaveFaults()
            _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectFaults)
        End Sub

        Private Sub SaveFaults()
            ' Walks the registers in list order and keeps only those answered. It drops 0 (an
            ' empty slot) and codes unknown to DriveErrors, then removes repeats. For example,
            ' codes 16, 0, 16, 99 with only 16 known give [16].
            Dim codes As List(Of Integer) = FaultRegisters _
                .Where(Function(register) _faultCodes.ContainsKey(register)) _
                .Select(Function(register) _faultCodes(register)) _
                .Where(Function(code) code > 0 AndAlso _drive.DriveErrors.ContainsKey(code)) _
                .Distinct().ToList()
            ' Set before the empty check, so a pass that finds nothing clears the previous
            ' message.
            _drive.FaultMessage = String.Join(vbNewLine, codes.Select(Function(code) _drive.DriveErrors(code)))
            If codes.Count = 0 Then
                Return
            End If

            Dim cue As Double = _drive.GetCueForFault()
            ' Double.MinValue from GetCueForFault means no cue and maps to the Integer.MinValue
            ' marker of DriveFaults. Otherwise CInt rounds half to even, so 12.5 gives 12.
            Dim cueNumber As Integer = If(cue = Double.MinValue, Integer.MinValue, CInt(cue))
            ' Nothing here checks FaultHistory for earlier entries, so a fault still held by the
            ' drive is added again on every pass.
            For Each code As Integer In codes
                Dim fault As New DriveFaults(_drive.DriveErrors(code), Date.Now, cueNumber)
                ActivityLog.LogError(Me, fault.ToString())
                _drive.FaultHistory.Add(fault)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Detect Faults"
        End Function
    End Class
End Namespace
