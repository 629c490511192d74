''' <summary>
''' Codes a motor reports about itself. GroupStatus holds one of GroupStatuses; the motor view
''' shows each code as text.
''' </summary>
Public NotInheritable Class MotorEnums

    ''' <summary>
    ''' The motor's group-motion status as the stagehand reports it in its status, or as the
    ''' switchboard sets it when the motor stops answering.
    ''' </summary>
    Public Enum GroupStatuses
        GroupOk = 0
        MotorTimedOut = 1
        FailedToSend = 2
        FailedToReceive = 3
        MotorFaulted = 4
        GroupFaulted = 5
        PositionError = 6
        SwitchboardTimedOut = 7
    End Enum

End Class
