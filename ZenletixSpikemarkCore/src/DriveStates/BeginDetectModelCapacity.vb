Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Reads the capacity text of an 800 series drive and adds it to the DriveModelNumber. Other
    ''' families have no capacity registers and go straight on.
    ''' </summary>
    Public Class BeginDetectModelCapacity
        Inherits BeginDetectModel

        Private Shared ReadOnly CapacityRegisters As Integer() = {
            MitsubishiModbusOffsetsA800.CAPACITY_CHARS_1_2, MitsubishiModbusOffsetsA800.CAPACITY_CHARS_3_4,
            MitsubishiModbusOffsetsA800.CAPACITY_CHARS_5_6}

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        ''' <summary>
        ''' Only an A800 or E800 family, as set by BeginDetectModel, is asked. RequestText clears
        ''' the shared _text first, so model text cannot mix into the capacity.
        ''' </summary>
        Public Overrides Sub DetectDrive()
            If _drive.DriveFamily = Drive.DriveFamilyEnum.A800 Or _drive.DriveFamily = Drive.DriveFamilyEnum.E800 Then
                RequestText(CapacityRegisters)
            Else
                _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectCapacity)
            End If
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            _text(response.RequestedRegister) = RegisterToText(response.Register1Response)
            ' Like the model read, this is complete once the last capacity register answers.
            If response.RequestedRegister = CapacityRegisters.Last() Then
                ' The final Trim removes the joining space when the capacity is all padding. For
                ' example, model "X" with capacity "" stays "X", not "X ".
                _drive.DriveModelNumber = $"{_drive.DriveModelNumber} {CollectText(CapacityRegisters)}".Trim()
                ActivityLog.LogInfo(Me, $"Drive {_drive.DriveModelNumber}")
                _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectCapacity)
            End If
        End Sub

        ''' <summary>
        ''' A failed capacity read leaves DriveModelNumber as the model step set it and moves on.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            _drive.State = _drive.States(Drive.DriveStateEnum.EndDetectCapacity)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Detect Capacity"
        End Function
    End Class
End Namespace
