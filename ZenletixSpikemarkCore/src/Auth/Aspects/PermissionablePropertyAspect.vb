' PostSharp aspect that intercepts reads and writes of a property or field and tags that location
' with a permission. CompileTimeInitialize runs at build time and fills a blank or whitespace
' PermissionName with the location's name, and PSerializable serialization carries that value into
' runtime. OnGetValue and OnSetValue only call the base class, which carries out the get or set
' unchanged, so no permission is checked on access.
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports System.Diagnostics.CodeAnalysis

Imports PostSharp.Aspects
Imports PostSharp.Serialization

Namespace Auth.Aspects
<PostSharp.Extensibility.MulticastAttributeUsage(PersistMetaData:=True)>
<PSerializable>
Public Class PermissionablePropertyAspect
    Inherits PostSharp.Aspects.LocationInterceptionAspect
    Implements IPermissionable

    Public Property PermissionName As String Implements IPermissionable.PermissionName
    Public Property Description As String Implements IPermissionable.Description
    Public Property PermissionParent As Permission Implements IPermissionable.PermissionParent
    Public Property AssociatedPermission As Permission

    Public Sub New()

    End Sub

    Public Overrides Sub CompileTimeInitialize(targetLocation As PostSharp.Reflection.LocationInfo, aspectInfo As PostSharp.Aspects.AspectInfo)
        MyBase.CompileTimeInitialize(targetLocation, aspectInfo)
        If String.IsNullOrWhiteSpace(PermissionName) Then
            PermissionName = targetLocation.Name
        End If
    End Sub

    Public Overrides Sub RuntimeInitialize(locationInfo As PostSharp.Reflection.LocationInfo)
        MyBase.RuntimeInitialize(locationInfo)
    End Sub

    Public Overrides Sub OnSetValue(args As LocationInterceptionArgs)
        MyBase.OnSetValue(args)
    End Sub

    Public Overrides Sub OnGetValue(args As LocationInterceptionArgs)
        MyBase.OnGetValue(args)

    End Sub
End Class
End Namespace
