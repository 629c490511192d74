Imports System.Reflection
Imports Zenletix.SpikemarkCore.Auth.Attributes
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Serialization

Namespace Auth.Aspects
''' <summary>
''' Guards a method or property setter: when the current user lacks the permission, or lacks admin
''' rights if AdminOnly is set, the call is refused with an UnauthorizedAccessException before the
''' body runs.
''' </summary>
<PSerializable>
Public Class AuthorizationAspect : Inherits OnMethodBoundaryAspect

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property PermissionName As String
    Public Property AdminOnly As Boolean = False

    ''' <summary>
    ''' Whether the current user may run the guarded member now.
    ''' </summary>
    Public ReadOnly Property IsAuthorized As Boolean
        Get
            If AdminOnly Then
                Return AuthProvider.Instance.IsAdmin()
            End If
            Return AuthProvider.Instance.IsAuthorized(PermissionName)
        End Get
    End Property

    Public Overrides Sub CompileTimeInitialize(ByVal method As MethodBase, ByVal aspectInfo As AspectInfo)
        ' With no name given, the method name is the permission.
        If String.IsNullOrEmpty(PermissionName) Then
            PermissionName = method.Name
        End If
    End Sub

    Public Overrides Function CompileTimeValidate(ByVal method As MethodBase) As Boolean
        If method.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing Then Return False

        If AdminOnly Then Return True

        Dim resolvedName As String = If(String.IsNullOrEmpty(PermissionName), method.Name, PermissionName)
        If SpikemarkPermissions.GetPermissionByName(resolvedName) Is Nothing Then
            Message.Write(method, SeverityType.Error, "InvalidPermissionName", "The permission name '{0}' is not valid. The AuthorizationAspect will not be applied.", resolvedName)
            Return False
        End If

        Return True
    End Function

    Public Overrides Sub OnEntry(ByVal args As MethodExecutionArgs)
        If Not IsAuthorized Then
            Throw New UnauthorizedAccessException(
                If(AdminOnly,
                   "Administrative privileges are required.",
                   String.Format("The permission '{0}' is required.", PermissionName)))
        End If
    End Sub

End Class
End Namespace
