Imports Zenletix.SpikemarkCore.Auth

Namespace Auth.Roles

    Public Interface IRoleManager
        Inherits ICrudManager(Of SpikemarkRole)

        ''' <summary>
        ''' Both roles are settable, so read them when needed rather than caching.
        ''' </summary>
        Property [DefaultRole] As SpikemarkRole

        Property [AdminRole] As SpikemarkRole

        ''' <summary>
        ''' The roles, keyed by their lower-case names.
        ''' </summary>
        ReadOnly Property Items As ZENLETIX.DataStructures.ObservableDictionary(Of String, SpikemarkRole)

    End Interface
End Namespace
