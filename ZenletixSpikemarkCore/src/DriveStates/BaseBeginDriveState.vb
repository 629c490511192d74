Namespace DriveStates
    ''' <summary>
    ''' A state that has sent one or more requests to the drive and waits for their answers. Ready
    ''' reports (nothing answered yet) are ignored; an answer with a controller code goes to
    ''' ResponseInvalid, any other answer to ResponseReady.
    ''' </summary>
    Public MustInherit Class BaseBeginDriveState
        Inherits BaseDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub HandleModbusResponseReturned(response As FastStatusModbusResponse)
            If IsReadyResponse(response) Then
                Return
            End If
            If UnsignedResponse(response) >= INVALID_RESPONSE_RANGE Then
                ResponseInvalid(response)
            Else
                ResponseReady(response)
            End If
        End Sub

        Protected MustOverride Sub ResponseReady(response As FastStatusModbusResponse)

        Protected MustOverride Sub ResponseInvalid(response As FastStatusModbusResponse)
    End Class
End Namespace
