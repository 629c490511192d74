' Waits out a drive reset by counting Modbus responses, then moves the drive to EndReset once
' sixteen have been counted.
Namespace DriveStates

Public Class WaitForDriveReset
    Inherits BaseDriveState
    Private _hitCount As Integer = 0


    Public Sub New(drive As Drive)
        MyBase.New(drive)
    End Sub

    Public Overrides Sub HandleModbusResponseReturned(ByVal response As FastStatusModbusResponse)
        ' Until one response is counted, a reading below INVALID_RESPONSE_RANGE reissues the
        ' RATED_CURRENT read instead of counting. After one is counted, every later response only
        ' increments the counter.
        If (response.Register1Response() < INVALID_RESPONSE_RANGE And _hitCount < 1) Then
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.RATED_CURRENT},1")
        Else
            _hitCount += 1
        End If

        If (_hitCount >= 16) Then
            ' Clearing the count lets this state start over if the drive enters it again.
            _hitCount = 0
            _drive.State = _drive.States(Drive.DriveStateEnum.EndReset)
        End If
    End Sub

    ''' <summary>
    ''' Drive commands are ignored while the reset completes.
    ''' </summary>
    Public Overrides Sub DetectDrive()
    End Sub

    Public Overrides Sub DetectFaults()

    End Sub

    Public Overrides Sub Reset()
    End Sub

    Public Overrides Sub ReadParameter()

    End Sub

    Public Overrides Sub WriteParameters()

    End Sub

    Public Overrides Sub Undetectable()

    End Sub

    Public Overrides Sub LogStats()
    End Sub

    Public Overrides Function ToString() As String
        Return "Waif For Drive Reset"
    End Function
End Class
End Namespace
