' Attaches a single permission name string to a property; AllowMultiple is off, and properties
' that override it inherit it.
Namespace Auth.Attributes
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
Public Class PermissionableAttribute
    Inherits Attribute

    Public Property Permission As String
    Public Sub New(permission As String)
        Me.Permission = permission
    End Sub
End Class
End Namespace
