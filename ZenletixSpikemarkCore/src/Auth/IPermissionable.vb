Imports Zenletix.SpikemarkCore.Auth.Permissions

Namespace Auth
    ''' <summary>
    ''' PermissionName may be a separator-joined path of parent names. Renaming a parent changes how
    ''' its children are reached, and PermissionParent is Nothing at the root.
    ''' </summary>
    Public Interface IPermissionable

        ''' <summary>
        ''' The unique name of this permissionable for reference.  May be joined with a separator
        ''' to contain a "Path" of parent permissions(if present) that can be used to access this permission.
        ''' </summary>
        Property PermissionName() As String

        ''' <summary>
        ''' The human-readable description of what this permission allows access to.  This may be used as the
        ''' title in displays if no DisplayName is present.
        ''' </summary>
        Property Description() As String

        ''' <summary>
        ''' The parent node of this permission if present or null/nothing if there is no parent.
        ''' </summary>
        Property PermissionParent() As Permission

    End Interface
End Namespace
