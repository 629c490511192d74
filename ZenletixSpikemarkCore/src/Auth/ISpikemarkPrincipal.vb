' Extends the framework IPrincipal with the Spikemark role, its permissions, an identifier and
' user data, and lets callers test access either by a permission path string or by a Permission
' object.
Imports System.Security.Principal
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkCore.Auth.Permissions

Namespace Auth
    Public Interface ISpikemarkPrincipal
        Inherits IPrincipal

        ReadOnly Property Role As SpikemarkRole

        ReadOnly Property Permissions As IEnumerable(Of Permission)

        ReadOnly Property Identifier As String

        ReadOnly Property UserData As UserData

        Function HasPermission(ByVal permissionPath As String) As Boolean

        Function HasPermission(ByVal permission As Permission) As Boolean

    End Interface
End Namespace
