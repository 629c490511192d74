' Value type describing a role: a name, a description, deletability and universal-permission
' flags, a list of Permission objects and a GUID that alone decides equality. JSON serialization
' skips Permissions and goes through PermissionNames, and the JsonConstructor rebuilds the list
' from those names while keeping the stored GUID. The other two constructors both create a fresh
' GUID, so building the same role twice gives two unequal values.
Imports System.Collections.Immutable
Imports System.Text.Json.Serialization
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports System.Diagnostics.CodeAnalysis
Namespace Auth.Roles
Public Structure SpikemarkRole
    Implements Identifiable
    Public Property GUID As Guid
    Public Property Name As String Implements Identifiable.Name
    Public Property Description As String
    Public Property Deletable As Boolean
    ''' <summary>
    ''' SpikemarkRole is a structure but List is a reference type, so copies of a role share one
    ''' list, and adding to one copy's Permissions shows in every copy.
    ''' </summary>
    <JsonIgnore>
    Public Property Permissions As List(Of Permission)
        Set(value As List(Of Permission))
            _permissions = value
        End Set
        Get
            Return _permissions
        End Get
    End Property
    Public Sub New(name As String, permissions As List(Of Permission), Optional deletable As Boolean = True, Optional description As String = "", Optional universalPermissions As Boolean = False)
        Me.Name = name
        Me.Permissions = permissions
        Me.HasUniversalPermissions = universalPermissions
        Me.Deletable = deletable
        Me.Description = description
        Me.GUID = Guid.NewGuid()
    End Sub
    Public Sub New(name As String, permissions As List(Of String), Optional deletable As Boolean = True, Optional description As String = "", Optional universalPermissions As Boolean = False)
        ' Forwards to the JsonConstructor with a new GUID, where the names are turned into
        ' Permission objects through the PermissionNames setter.
        Me.New(name, permissions, deletable, description, Guid.NewGuid(), universalPermissions)
    End Sub
    Public Property PermissionNames As List(Of String)
        Get
            Return Me.Permissions.Select(Function(p As Permission)
                                             Return p.Name
                                         End Function).ToList()
        End Get
        Set(value As List(Of String))
            ' Names that GetPermissionByName can't resolve are dropped: for the names A and
            ' Missing, where only A resolves, Permissions ends up holding just A.
            Me.Permissions = value.Select(Function(p As String)
                                              Return SpikemarkPermissions.GetPermissionByName(p)
                                          End Function).Where(Function(p)
                                                                  Return p IsNot Nothing
                                                              End Function).ToList()
        End Set
    End Property
    <SuppressMessage("SonarLint", "S107")> 'we have to be able to specify a separate GUID for this to work
    <JsonConstructor>
    Public Sub New(name As String,
                   permissionNames As List(Of String),
                   deletable As Boolean,
                   description As String,
                   GUID As Guid,
                   HasUniversalPermissions As Boolean)
        Me.Name = name
        Me.PermissionNames = permissionNames
        Me.HasUniversalPermissions = HasUniversalPermissions
        Me.Deletable = deletable
        Me.Description = description
        Me.GUID = GUID
    End Sub
    Public Property HasUniversalPermissions As Boolean
    Private _permissions As List(Of Permission)

    ''' <summary>
    ''' Only the GUID is compared, so two roles with the same name but different GUIDs are unequal,
    ''' while a renamed copy still equals the original.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return obj IsNot Nothing AndAlso TypeOf obj Is SpikemarkRole AndAlso Me.GUID = CType(obj, SpikemarkRole).GUID
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.GUID.GetHashCode()
    End Function
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    Public Shared Operator =(role1 As SpikemarkRole, role2 As SpikemarkRole) As Boolean
        Return role1.Equals(role2)
    End Operator
    Public Shared Operator <>(role1 As SpikemarkRole, role2 As SpikemarkRole) As Boolean
        Return Not role1.Equals(role2)
    End Operator
End Structure
End Namespace
