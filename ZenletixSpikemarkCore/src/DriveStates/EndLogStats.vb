' Handles the Modbus reply that ends one stats-logging cycle. While the logged movement is still
' running, it loops back to BeginLogStats. Otherwise it records a final zeroed sample, attaches
' the collected stats to the movement, clears the movement and returns to Idle.
Imports ZENLETIX.Logging
Namespace DriveStates
    Public Class EndLogStats
        Inherits BaseDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        ''' <summary>
        ''' Left empty so that a LogStats call arriving in this state does nothing; logging restarts
        ''' only through the loop below.
        ''' </summary>
        Public Overrides Sub LogStats()
        End Sub

        Public Overrides Sub HandleModbusResponseReturned(response As FastStatusModbusResponse)
            ' Acts only on a ready-for-next reply, in either its signed or unsigned form. Any
            ' other reply value is ignored and the state stays put.
            If Not (response.Register1Response <> SIGNED_READY_FOR_NEXT_RESPONSE And response.Register1Response <> UNSIGNED_READY_FOR_NEXT_RESPONSE) Then
                If _drive.LoggingMovement IsNot Nothing Then
                    If _drive.LoggingMovement.State.IsRunning Then
                        _drive.State = _drive.States(Drive.DriveStateEnum.BeginLogStats)
                        _drive.State.LogStats()
                        Exit Sub
                    End If
                End If
                ActivityLog.LogInfo(Me, "Done logging")
                ' We are done logging
                _drive.LiveFrequency = 0.0R
                _drive.LiveCurrent = 0.0R
                _drive.LiveVoltage = 0.0R
                _drive.LoggedStats.Add(New DriveStats(response.Position, _drive.LiveFrequency, _drive.LiveCurrent, _drive.LiveVoltage))
                If _drive.LoggingMovement IsNot Nothing Then _drive.LoggingMovement.MovementStats.Add(_drive.LoggedStats)
                _drive.LoggingMovement = Nothing
                _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "End Log Stats"
        End Function
    End Class

End Namespace
