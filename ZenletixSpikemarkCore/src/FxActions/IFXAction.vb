Namespace FxActions
    ''' <summary>
    ''' An FXAction triggers something to/in Spikemark from the connected Fx, usually a motor stopping.
    ''' </summary>
    Public Interface IFXAction

        ''' <summary>
        ''' Notifies the FXAction that one of it's linked digital inputs has been activated.
        ''' </summary>
        Sub InputActivated()

        ''' <summary>
        ''' Notifies the FXAction that one of it's linked digital inputs has been deactivated.
        ''' </summary>
        Sub InputDeactivated()

        ''' <summary>
        ''' A Double in seconds, so fractional debounce times such as 0.25 are allowed.
        ''' </summary>
        Property DebounceSeconds() As Double

    End Interface
End Namespace
