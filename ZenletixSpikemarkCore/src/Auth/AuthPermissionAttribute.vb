' Records on a property or class which AuthUtilities.PermissionType it requires, plus two
' AuthUtilities.EditModeType values named for users without and with that permission. The
' permission type is set through the constructor, while the edit modes default to Read and
' ReadWrite and can be overridden as named arguments. Each public property reads and writes a
' private auto-property, so reading an edit mode that was never set returns its default.
Namespace Auth
<System.AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
Public Class AuthPermissionAttribute
    Inherits Attribute

    Private Property _requiredPermission As AuthUtilities.PermissionType
    Public Property RequiredPermission As AuthUtilities.PermissionType
        Get
            Return Me._requiredPermission
        End Get
        Set(value As AuthUtilities.PermissionType)
            Me._requiredPermission = value
        End Set
    End Property
    Public Sub New(requiredPermission As AuthUtilities.PermissionType)
        _requiredPermission = requiredPermission
    End Sub
    Private Property _nonAuthorizedEditMode As AuthUtilities.EditModeType = AuthUtilities.EditModeType.Read
    Public Property NonAuthorizedEditMode As AuthUtilities.EditModeType
        Get
            Return Me._nonAuthorizedEditMode
        End Get
        Set(value As AuthUtilities.EditModeType)
            Me._nonAuthorizedEditMode = value
        End Set
    End Property
    Private Property _authorizedEditMode As AuthUtilities.EditModeType = AuthUtilities.EditModeType.ReadWrite
    Public Property AuthorizedEditMode As AuthUtilities.EditModeType
        Get
            Return Me._authorizedEditMode
        End Get
        Set(value As AuthUtilities.EditModeType)
            Me._authorizedEditMode = value
        End Set
    End Property
End Class
End Namespace
