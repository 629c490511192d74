' Receives Showstopper button, jog, watchdog and disconnect events, each with the sending
' ShowstopperNet, and reports whether a cue may run.
Namespace ShowstopperNet
    Public Interface IShowstopperNetListener

        Sub GoButtonDown(ByVal sender As ShowstopperNet)
        Sub NextButtonDown(ByVal sender As ShowstopperNet)
        Sub PrevButtonDown(ByVal sender As ShowstopperNet)
        Sub JumpButtonDown(ByVal sender As ShowstopperNet)
        Sub DeadmanButtonDown(ByVal sender As ShowstopperNet)
        Sub DeadmanButtonUp(ByVal sender As ShowstopperNet)

        ''' <summary>
        ''' These four jog members are marked obsolete with the error flag set to False, so using
        ''' them only produces a compiler warning; IJogModule offers matching jog button, paddle and
        ''' position members.
        ''' </summary>
        <Obsolete("This is being replaced by JogModule implementation.", False)>
        Sub JogButtonDown(ByVal sender As ShowstopperNet)
        <Obsolete("This is being replaced by JogModule implementation.", False)>
        Sub JogButtonUp(ByVal sender As ShowstopperNet)
        <Obsolete("This is being replaced by JogModule implementation.", False)>
        Function JogPaddleChange(ByVal sender As ShowstopperNet, ByVal value As Integer) As Integer
        <Obsolete("This is being replaced by JogModule implementation.", False)>
        Sub JogPositionChange(ByVal sender As ShowstopperNet, ByVal positionChange As Double)

        Sub WatchdogTimeout(ByVal sender As ShowstopperNet)
        Sub Disconnected(ByVal sender As ShowstopperNet)

        ReadOnly Property CanRunCue As Boolean

    End Interface
End Namespace
