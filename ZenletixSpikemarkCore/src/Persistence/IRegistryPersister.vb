' Saves and loads string values by key at a configurable registry location, with an editing flag.
Namespace Persistence
    Public Interface IRegistryPersister
        Property RegistryLocation As String
        Property EditingEnabled As Boolean

        Sub SaveValue(key As String, value As String)
        Function LoadValue(key As String) As String

    End Interface
End Namespace
