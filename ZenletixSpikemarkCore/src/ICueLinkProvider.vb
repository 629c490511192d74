''' <summary>
''' Contract for any object that exposes its collection of cue links.
''' </summary>
Public Interface ICueLinkProvider
    ReadOnly Property Links As CueLinkCollection
End Interface
