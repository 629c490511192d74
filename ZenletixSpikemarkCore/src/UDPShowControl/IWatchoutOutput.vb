' Flag for whether Watchout output includes the transition rate.
Namespace UDPShowControl
    Public Interface IWatchoutOutput

        Property IncludeTransitionRate() As Boolean

    End Interface
End Namespace
