Namespace MotorStates
    ''' <summary>
    ''' Any interesting states around notifiable faults added to the new architecture.
    ''' </summary>
    Public Interface IStateFaults

        ''' <summary>
        ''' Each member is a change notification with no arguments, so handlers read the new state
        ''' themselves.
        ''' </summary>
        Sub LimitSwitchesChanged()
        Sub UltimateLimitSwitchChanged()
        Sub XGrooveSwitchChanged()

        Sub DriveFaultChanged()
        Sub BrakeFaultChanged()
        Sub StagehandBusyFaultChanged()

        Sub ExternalFaultChanged()

        Sub FwdInterlockChanged()
        Sub RevInterlockChanged()
        Sub AllStopInterlockChanged()
        Sub EStopChanged()
        Sub SlzAbortChanged()

        ''' <summary>
        ''' The stagehand the state belongs to.
        ''' </summary>
        ReadOnly Property Stagehand As Stagehand

    End Interface
End Namespace
