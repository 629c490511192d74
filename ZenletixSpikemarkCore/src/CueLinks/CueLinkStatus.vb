Namespace CueLinks
''' <summary>
''' State of one cue link; only Inactive is set by hand.
''' </summary>
Public Enum CueLinkStatus
    Idle          'Link is operating normally and is waiting for its trigger
    Inactive     ' manual inhibiting of link
    Loaded
    Running
End Enum
End Namespace
