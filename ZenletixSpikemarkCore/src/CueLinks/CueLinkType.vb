' Kinds of trigger a cue link can wait for.
Namespace CueLinks
Public Enum CueLinkType
    completion
    position
    time
    input
End Enum
End Namespace
