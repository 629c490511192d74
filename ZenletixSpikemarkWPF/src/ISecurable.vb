''' <summary>
''' Holds a permission name that can be read and replaced.
''' </summary>
Public Interface ISecurable

    Property PermissionName As String

End Interface
