' Authentication strategy for running with authentication off: it reports AuthenticationEnabled as
' False and its type as AuthStrategyType.None, and hands out one guest principal built once in the
' constructor.
Imports System.Collections.Immutable
Imports System.Security.Principal
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles

Namespace Auth
Public Class NoAuthStrategy
    Implements IAuthStrategy
    Public ReadOnly GuestPrincipal As SpikemarkPrincipal
    Public Sub New()
        GuestPrincipal = New SpikemarkPrincipal(
            New GenericIdentity("Guest"),
            New SpikemarkRole("No Auth Role", New List(Of Permission)))
    End Sub
    Public ReadOnly Property AuthenticationEnabled As Boolean Implements IAuthStrategy.AuthenticationEnabled
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property StrategyType As AuthProvider.AuthStrategyType Implements IAuthStrategy.StrategyType
        Get
            Return AuthProvider.AuthStrategyType.None
        End Get
    End Property
    ''' <summary>
    ''' Ignores both arguments and returns the same GuestPrincipal instance on every call; that
    ''' principal's "No Auth Role" holds an empty permission list.
    ''' </summary>
    Public Function Authenticate(username As String, password As String) As ISpikemarkPrincipal Implements IAuthStrategy.Authenticate
        Return GuestPrincipal
    End Function
End Class
End Namespace
