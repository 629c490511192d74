' The four cue link kinds, each with a matching mapper slot in IBaseCueLinkDataMapper.
Namespace Persistence.V2.Models.CueLinks
    Public Enum CueLinkType
        completion
        position
        time
        input
    End Enum
End Namespace
