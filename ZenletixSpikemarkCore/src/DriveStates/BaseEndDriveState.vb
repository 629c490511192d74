Namespace DriveStates
    ''' <summary>
    ''' A state that waits until the motor controller has no more drive answers to report (a ready
    ''' report), so that the next step's answers cannot mix with answers still on their way from
    ''' this one. Answers that arrive meanwhile are dropped.
    ''' </summary>
    Public MustInherit Class BaseEndDriveState
        Inherits BaseDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub HandleModbusResponseReturned(response As FastStatusModbusResponse)
            If IsReadyResponse(response) Then
                ReadyToSendNextMessage()
            End If
        End Sub

        Protected MustOverride Sub ReadyToSendNextMessage()
    End Class
End Namespace
