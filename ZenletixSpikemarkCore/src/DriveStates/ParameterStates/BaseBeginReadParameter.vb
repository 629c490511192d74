' Shared logic for the states that read a single drive register. ReadParameter issues a
' one-register Modbus read, and each subclass stores the reply in its ResponseReady.
' TransitionToNextState then moves to the end state given to the constructor.
Imports ZENLETIX.Logging
Namespace DriveStates.ParameterStates
    Public MustInherit Class BaseBeginReadParameter
        Inherits BaseBeginDriveState
        Private ReadOnly _parameter As String
        Private ReadOnly _nextState As String
        ''' <summary>
        ''' Set True by subclass constructors for registers D700 lacks; on D700 the read is then
        ''' skipped, but the chain still advances.
        ''' </summary>
        Protected _aSeriesOnly As Boolean = False
        Public Sub New(drive As Drive, parameter As String, nextState As Drive.DriveStateEnum)
            MyBase.New(drive)
            _parameter = parameter
            _nextState = nextState
        End Sub

        Public Overrides Sub ReadParameter()
            If _aSeriesOnly And _drive.DriveFamily = Drive.DriveFamilyEnum.D700 Then
                ActivityLog.LogInfo(Me, "Not for this drive")
                TransitionToNextState()
            Else
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{_parameter},1")
        End If
        End Sub

        ''' <summary>
        ''' A failed read is logged and passed over rather than aborting, so later reads still run
        ''' and the property keeps its earlier value.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to read parameter {_parameter}")
            TransitionToNextState()
        End Sub

        Protected Sub TransitionToNextState()
            _drive.State = _drive.States(_nextState)
        End Sub
    End Class
End Namespace
