' Implemented by anything that exposes a read-only collection of cue links.
Namespace Persistence.V2.Models.CueLinks
    Public Interface ICueLinkProvider
        ReadOnly Property Links() As CueLinkCollection
    End Interface
End Namespace
