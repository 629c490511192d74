Namespace Persistence
    ''' <summary>
    ''' Inherits IPersistentObjects, so a loader exposes the same mapper properties as ISaver.
    ''' </summary>
    Public Interface ILoader
        Inherits IPersistentObjects

        ''' <summary>
        ''' Settable flag, so a loader can be told to simulate before Load is called.
        ''' </summary>
        Property IsSimulating() As Boolean

        ''' <summary>
        ''' Loads a whole new show based on the given XDocument.
        ''' </summary>
        Function Load(ByVal xDoc As XDocument,
                      ByVal settings As Generic.List(Of ISettings)
                     ) As Show

    End Interface
End Namespace
