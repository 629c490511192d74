' Provides an ICueLinkProvider whose Links collection starts empty; this class itself never adds
' to it.
Option Explicit On
Option Strict On


Public Class EmptyCueLinkProvider
    Implements ICueLinkProvider

    Public Sub New()

    End Sub
    Dim _Links As New CueLinkCollection

    Public ReadOnly Property Links As CueLinkCollection Implements ICueLinkProvider.Links
        Get
            Return _Links
        End Get
    End Property
End Class
