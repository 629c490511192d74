' Reads the A800 control method register into _drive.ControlMethod, then moves to
' EndReadControlMethod.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadControlMethod
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.CONTROL_METHOD, Drive.DriveStateEnum.EndReadControlMethod)
            ' On D700 the request is skipped and the chain moves on, matching
            ' BeginWriteASeriesParameters, which also skips D700.
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for control Method")
            _drive.ControlMethod.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Control Method (Pr.800)"
        End Function
    End Class

End Namespace
