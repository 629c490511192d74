Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Reads the model name registers, which only the 800 series has. The name tells an A800 from an
    ''' E800 and becomes the DriveModelNumber; a 700 series does not answer and keeps the family found
    ''' from its poles register. A D700 is not asked.
    ''' </summary>
    Public Class BeginDetectModel
        Inherits BaseBeginDriveState

        Private Shared ReadOnly ModelRegisters As Integer() = {
            MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_1_2, MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_3_4,
            MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_5_6, MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_7_8,
            MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_9_10, MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_11_12,
            MitsubishiModbusOffsetsA800.MODELNUMBER_13_14, MitsubishiModbusOffsetsA800.MODELNUMBER_15_16,
            MitsubishiModbusOffsetsA800.MODELNUMBER_17_18, MitsubishiModbusOffsetsA800.MODELNUMBER_19_20}

        ''' <summary>
        ''' Text read so far, by register.
        ''' </summary>
        Protected ReadOnly _text As New Dictionary(Of Integer, String)

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub DetectDrive()
            If _drive.DriveFamily = Drive.DriveFamilyEnum.D700 Then
                _drive.DriveModelNumber = "D700 Series"
                _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectModel)
                Return
            End If
            RequestText(ModelRegisters)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            _text(response.RequestedRegister) = RegisterToText(response.Register1Response)
            If response.RequestedRegister = ModelRegisters.Last() Then
                Dim model As String = CollectText(ModelRegisters)
                ActivityLog.LogInfo(Me, $"Drive model {model}")
                _drive.DriveModelNumber = model
                If model.Contains("A8") Then
                    _drive.DriveFamily = Drive.DriveFamilyEnum.A800
                ElseIf model.Contains("E8") Then
                    _drive.DriveFamily = Drive.DriveFamilyEnum.E800
                End If
                _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectModel)
            End If
        End Sub

        ''' <summary>
        ''' A 700 series has no model registers; its family name stands in for the model.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            _drive.DriveModelNumber = $"{_drive.DriveFamily} Series"
            _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectModel)
        End Sub

        Protected Sub RequestText(registers As Integer())
            _text.Clear()
            For Each register As Integer In registers
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{register},1")
            Next
        End Sub

        ''' <summary>
        ''' The text of the registers in order, without the padding.
        ''' </summary>
        Protected Function CollectText(registers As Integer()) As String
            Return String.Concat(registers.Select(Function(register) If(_text.ContainsKey(register), _text(register), ""))).Trim()
        End Function

        ''' <summary>
        ''' Two characters per register, high byte first: 18002 (&amp;H4652) is "FR". Bytes that are
        ''' not printable become spaces.
        ''' </summary>
        Protected Shared Function RegisterToText(value As Integer) As String
            Return ByteToChar((value >> 8) And &HFF) & ByteToChar(value And &HFF)
        End Function

        Private Shared Function ByteToChar(value As Integer) As Char
            If value < 32 Or value > 126 Then
                Return " "c
            End If
            Return Chr(value)
        End Function

        Public Overrides Function ToString() As String
            Return "Begin Detect Model"
        End Function
    End Class
End Namespace
