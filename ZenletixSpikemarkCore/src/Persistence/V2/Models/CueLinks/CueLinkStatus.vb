Namespace Persistence.V2.Models.CueLinks
    Public Enum CueLinkStatus
        ''' <summary>
        ''' Idle is first, so it is value 0 and the default for an unset status, not Inactive.
        ''' </summary>
        Idle
        ''' <summary>
        ''' Not currently ready to receive a <see cref="CueLink.Go"/> call.
        ''' Cue link status before <see cref="CueLink.Load"/> has been called.
        ''' </summary>
        Inactive
        ''' <summary>
        ''' Ready to receive a <see cref="CueLink.Go"/> call.  Cue link status AFTER
        ''' <see cref="CueLink.Load"/> was called.
        ''' </summary>
        Loaded
        ''' <summary>
        ''' <see cref="CueLink.Go"/> WAS called.
        ''' </summary>
        Running
    End Enum
End Namespace
