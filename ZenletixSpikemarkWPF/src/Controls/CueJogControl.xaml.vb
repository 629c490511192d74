Namespace Controls
    ''' <summary>
    ''' Main content of the main window: playbacks, the 3D stage and the device panels above, the
    ''' cue, jog and preset workspaces below. WindowLayoutManager saves and restores its column and
    ''' row sizes; the main window fills its content holders.
    ''' </summary>
    Partial Public Class CueJogControl
    End Class
End Namespace
