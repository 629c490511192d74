' A PostSharp interception aspect that gates Boolean functions on an authorization check. At build
' time it rejects targets that are not Boolean functions or whose permission cannot be found, and
' it fixes which permission applies. At run time OnInvoke asks AuthProvider.Instance whether the
' caller is an admin or holds that permission. A denied call returns False without running the
' method body.
Imports System.Reflection
Imports Zenletix.SpikemarkCore.Auth.Attributes
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Serialization

Namespace Auth.Aspects
<PSerializable>
Public Class BooleanAuthInterceptorAspect : Inherits MethodInterceptionAspect

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property PermissionName As String
    Public Property RequiredPermission() As Permission
    Public Property AdminOnly As Boolean = False

    ''' <summary>
    ''' Precedence is an explicit RequiredPermission, then an explicit PermissionName, then the
    ''' method's own name. For example, an unnamed aspect on IsEditable looks up "IsEditable". If
    ''' that lookup fails, RequiredPermission stays Nothing.
    ''' </summary>
    Public Overrides Sub CompileTimeInitialize(ByVal method As MethodBase, ByVal aspectInfo As AspectInfo)
        Dim methodName As String = method.Name
        If RequiredPermission IsNot Nothing Then
            PermissionName = RequiredPermission.Name
            Return
        End If

        If String.IsNullOrEmpty(PermissionName) Then
            PermissionName = methodName
        End If

        RequiredPermission = SpikemarkPermissions.GetPermissionByName(PermissionName)
    End Sub

    Public Overrides Function CompileTimeValidate(ByVal method As MethodBase) As Boolean
        ' NonPermissionable methods are skipped silently, without raising a build error.
        If method.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing Then Return False

        ' Constructors are MethodBase but not MethodInfo, so they are rejected here.
        If TypeOf (method) IsNot MethodInfo Then
            Message.Write(method, SeverityType.Error, "InvalidMethodSignature", "The method '{0}' must be a Boolean function. The BooleanAuthInterceptorAspect will not be applied.", method)
            Return False
        End If

        Dim targetMethodInfo As MethodInfo = DirectCast(method, MethodInfo)
        If targetMethodInfo.ReturnType IsNot GetType(Boolean) Then
            Message.Write(method, SeverityType.Error, "InvalidMethodSignature", "The method '{0}' must be a Boolean function. The BooleanAuthInterceptorAspect will not be applied.", method)
            Return False
        End If

        ' Admin-only checks never use the permission name, so no lookup is needed.
        If AdminOnly Then Return True

        ' Repeats the same precedence in local variables, so validation does not change the
        ' aspect's properties.
        Dim resolvedName As String = PermissionName
        Dim resolvedPermission As Permission = RequiredPermission
        If resolvedPermission IsNot Nothing Then
            resolvedName = resolvedPermission.Name
        Else
            If String.IsNullOrEmpty(resolvedName) Then resolvedName = method.Name
            resolvedPermission = SpikemarkPermissions.GetPermissionByName(resolvedName)
        End If

        If resolvedName Is Nothing OrElse resolvedPermission Is Nothing Then
            Message.Write(method, SeverityType.Error, "InvalidPermissionName", "The permission name '{0}' is not valid. The BooleanAuthInterceptorAspect will not be applied.", resolvedName)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Denial yields False rather than an exception, and Proceed is the only path into the original
    ''' body.
    ''' </summary>
    Public Overrides Sub OnInvoke(ByVal args As PostSharp.Aspects.MethodInterceptionArgs)

        Dim authorized As Boolean
        If AdminOnly Then
            authorized = AuthProvider.Instance.IsAdmin()
        Else
            authorized = AuthProvider.Instance.IsAuthorized(PermissionName)
        End If
        If Not authorized Then
            args.ReturnValue = False
        Else
            args.Proceed()
        End If
    End Sub

End Class
End Namespace
