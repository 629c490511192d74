' A type-level aspect that attaches a separate AuthorizationAspect, all with the same permission
' name, to the members of the target class. It covers public instance methods and property setters
' declared directly on that class. CompileTimeValidate first rejects a missing or unknown name.
' ProvideAspects then yields one aspect instance per member. NonPermissionable on the type or on a
' member opts it out.
Imports System.Collections.Generic
Imports System.Reflection
Imports Zenletix.SpikemarkCore.Auth.Attributes
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Serialization

Namespace Auth.Aspects
<PSerializable>
Public Class ClassAuthorizationAspect : Inherits TypeLevelAspect : Implements IAspectProvider

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property PermissionName As String

    Public Overrides Function CompileTimeValidate(ByVal type As Type) As Boolean

        If type.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing Then Return False

        ' Only Nothing is caught here. An empty name falls through to the lookup below and fails
        ' there if no permission has that name.
        If PermissionName Is Nothing Then
            Message.Write(type, SeverityType.Error, "InvalidPermissionName", "The permission name '{0}' is empty. The ClassAuthorizationAspect will not be applied.", PermissionName)
            Return False
        End If
        Dim permission = SpikemarkPermissions.GetPermissionByName(PermissionName)
        If permission Is Nothing Then
            Message.Write(type, SeverityType.Error, "InvalidPermissionName", "The permission name '{0}' is not valid. The ClassAuthorizationAspect will not be applied.", PermissionName)
            Return False
        End If

        Return True
    End Function

    Public Iterator Function ProvideAspects(targetElement As Object) As IEnumerable(Of AspectInstance) Implements IAspectProvider.ProvideAspects

        Dim targetType As Type = DirectCast(targetElement, Type)
        ' DeclaredOnly leaves out inherited members, and the flags leave out static and non-public
        ' ones.
        Dim methodInfos As MethodInfo() = targetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        For Each method As MethodInfo In methodInfos
            If method.IsConstructor Then Continue For
            ' Property getters and setters are skipped in this loop. Getters are never guarded,
            ' and setters are handled in the property loop below.
            If method.IsSpecialName Then
                If method.Name.StartsWith("get_") OrElse method.Name.StartsWith("set_") Then Continue For
            End If
            If method.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing Then Continue For

            ' Each member gets its own aspect instance carrying a copy of the class-level name.
            Dim newAspect = New AuthorizationAspect()
            newAspect.PermissionName = PermissionName
            Yield New AspectInstance(method, newAspect)
        Next
        Dim propertyInfos As PropertyInfo() = targetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        For Each pinfo As PropertyInfo In propertyInfos
            ' Read-only properties are skipped. The attribute can be placed either on the property
            ' or on its setter.
            If pinfo.SetMethod Is Nothing Then Continue For
            If (pinfo.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing) Or
                (pinfo.SetMethod.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing) Then Continue For

            Dim newAspect = New AuthorizationAspect()
            newAspect.PermissionName = PermissionName
            Yield New AspectInstance(pinfo.SetMethod, newAspect)
        Next

    End Function

End Class
End Namespace
