' Satisfies ICueLinkProvider with a fresh, initially empty CueLinkCollection per instance.
Namespace Persistence.V2.Models.CueLinks
Public Class EmptyCueLinkProvider
    Implements ICueLinkProvider

    Private _Links As New CueLinkCollection

    Public ReadOnly Property Links As CueLinkCollection Implements ICueLinkProvider.Links
        Get
            Return _Links
        End Get
    End Property
End Class
End Namespace
