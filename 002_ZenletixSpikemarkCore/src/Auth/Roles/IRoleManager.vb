Imports Zenletix.SpikemarkCore.Auth

Namespace Auth.Roles

    Public Interface IRoleManager
        Inherits ICrudManager(Of SpikemarkRole)

        ''' <summary>
        ''' Both roles are settable, so read them when needed rather than caching.
        ''' </summary>
        Property [DefaultRole] As SpikemarkRole

        Property [AdminRole] As SpikemarkRole

    End Interface
End Namespace
