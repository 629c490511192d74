' Represents a user as an IPrincipal whose authorization rests entirely on one SpikemarkRole. It
' is built either from an identity and a role, or from a UserData record whose name becomes a
' GenericIdentity. Role checks compare the role name. Permission checks return True at once for
' roles with universal permissions and otherwise test the role's permission list. The string
' overload resolves its argument to a Permission before checking.
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports System.Security.Principal

Namespace Auth
    Public Class SpikemarkPrincipal
        Implements ISpikemarkPrincipal


        Private _identity As IIdentity = Nothing

        Private _role As SpikemarkRole = AuthUtilities.DefaultGuestRole
        ''' <summary>
        ''' Stays Nothing when the identity-and-role constructor is used, so UserData returns
        ''' Nothing for such principals.
        ''' </summary>
        Private _backingData As UserData


        Public Sub New(identity As IIdentity, role As SpikemarkRole)
            _identity = identity
            _role = role
        End Sub

        Public Sub New(backingData As UserData)
            ' The generic identity carries only the user's name, which Identifier later returns.
            _identity = New GenericIdentity(backingData.Name)
            _role = backingData.Role
            _backingData = backingData
        End Sub

        Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
            Get
                Return _identity
            End Get
        End Property

        Public ReadOnly Property Role As SpikemarkRole Implements ISpikemarkPrincipal.Role
            Get
                Return _role
            End Get
        End Property

        Public ReadOnly Property Permissions As IEnumerable(Of Permission) Implements ISpikemarkPrincipal.Permissions
            Get
                Return _role.Permissions
            End Get
        End Property

        Public ReadOnly Property Identifier As String Implements ISpikemarkPrincipal.Identifier
            Get
                Return _identity.Name
            End Get
        End Property

        Public ReadOnly Property UserData As UserData Implements ISpikemarkPrincipal.UserData
            Get
                Return _backingData
            End Get
        End Property

        Public Function IsInRole(roleName As String) As Boolean Implements IPrincipal.IsInRole
            ' A principal matches only its single role's name, compared exactly and
            ' case-sensitively under the default Option Compare Binary.
            Return Role.Name = roleName
        End Function

        Public Function HasPermission(permission As Permission) As Boolean Implements ISpikemarkPrincipal.HasPermission
            If _role.HasUniversalPermissions Then
                Return True
            Else
                ' Contains uses the default equality of Permission, which is reference identity
                ' unless the type overrides Equals.
                Return Role.Permissions.Contains(permission)
            End If
        End Function

        Public Function HasPermission(permissionPath As String) As Boolean Implements ISpikemarkPrincipal.HasPermission
            If _role.HasUniversalPermissions Then
                Return True
            Else
                ' The string is tried as a path first and then as a name, so a string matching
                ' both resolves by path; an unresolved string yields False.
                Dim permission = SpikemarkPermissions.GetPermissionByPath(permissionPath)
                If permission IsNot Nothing Then
                    Return HasPermission(permission)
                Else
                    permission = SpikemarkPermissions.GetPermissionByName(permissionPath)
                    If permission IsNot Nothing Then
                        Return HasPermission(permission)
                    Else
                        Return False
                    End If
                End If
            End If
        End Function

    End Class

End Namespace
