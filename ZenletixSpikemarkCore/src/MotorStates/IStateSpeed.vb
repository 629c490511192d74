Namespace MotorStates
    ''' <summary>
    ''' Any interesting states around notifiable speed/rate events added to the new architecture.
    ''' </summary>
    Public Interface IStateSpeed

        ''' <summary>
        ''' Only one notification so far, and it takes no arguments.
        ''' </summary>
        Sub SLZMismatch()

    End Interface
End Namespace
