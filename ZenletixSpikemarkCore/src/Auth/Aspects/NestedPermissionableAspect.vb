' A location-level aspect for a field or property. It applies permission checks to the members of
' that location's type, not to the location itself. Public instance methods declared on that type
' each receive a PermissionableMethodAspect. Public instance properties declared on that type each
' receive a PermissionablePropertyAspect. They either share one permission name or get a name
' suffixed per member.
Imports System.Collections.Generic

Imports System.Reflection
Imports Zenletix.SpikemarkCore.Auth.Attributes
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Reflection
Imports PostSharp.Serialization

Namespace Auth.Aspects
<PSerializable>
Public Class NestedPermissionableAspect : Inherits LocationLevelAspect : Implements IAspectProvider

    Public Property GenerateUniquePermissions As Boolean = False
    Public Property PermissionName As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Iterator Function ProvideAspects(targetElement As Object) As IEnumerable(Of AspectInstance) Implements IAspectProvider.ProvideAspects

        Dim targetLocation As LocationInfo = DirectCast(targetElement, LocationInfo)

        ' The declared type of the field or property is used, not the runtime type of the value it
        ' holds.
        Dim targetType As Type = targetLocation.LocationType
        ' Unlike the class-level aspect, this loop does no filtering. Property accessor methods
        ' and NonPermissionable members are included.
        Dim methodInfos As MethodInfo() = targetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        For Each method As MethodInfo In methodInfos
            Dim newAspect = New PermissionableMethodAspect()
            ' With PermissionName "Orders" and a method Submit, the result is "Orders.Submit". If
            ' PermissionName is Nothing, the & operator treats it as empty, giving ".Submit".
            If GenerateUniquePermissions Then
                newAspect.PermissionName = PermissionName & "." & method.Name
            Else
                newAspect.PermissionName = PermissionName
            End If
            Yield New AspectInstance(method, newAspect)
        Next
        Dim propertyInfos As PropertyInfo() = targetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        For Each pinfo As PropertyInfo In propertyInfos
            ' Properties are targeted as a whole here, whereas the class-level aspect targets only
            ' the setter method.
            Dim newAspect = New PermissionablePropertyAspect()
            If GenerateUniquePermissions Then
                newAspect.PermissionName = PermissionName & "." & pinfo.Name
            Else
                newAspect.PermissionName = PermissionName
            End If
            Yield New AspectInstance(pinfo, newAspect)
        Next

    End Function

End Class
End Namespace
