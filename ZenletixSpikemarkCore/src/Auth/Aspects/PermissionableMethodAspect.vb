' PostSharp aspect that wraps a method's entry and exit and names a permission after it. During
' the build, CompileTimeInitialize fills PermissionName with the method's name when none was
' given, and the serialized aspect carries that value into runtime. RuntimeInitialize and OnEntry
' only defer to the base class, so entering the method performs no check here.
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports System.Diagnostics.CodeAnalysis

Namespace Auth.Aspects
<PostSharp.Extensibility.MulticastAttributeUsage(PersistMetaData:=True)>
<System.Serializable>
Public Class PermissionableMethodAspect
    Inherits PostSharp.Aspects.OnMethodBoundaryAspect
    Implements IPermissionable

    Public Property PermissionName As String Implements IPermissionable.PermissionName
    Public Property Description As String Implements IPermissionable.Description
    Public Property PermissionParent As Permission Implements IPermissionable.PermissionParent

    Public Sub New()

    End Sub

    Public Overrides Sub CompileTimeInitialize(method As Reflection.MethodBase, aspectInfo As PostSharp.Aspects.AspectInfo)
        MyBase.CompileTimeInitialize(method, aspectInfo)
        If String.IsNullOrWhiteSpace(PermissionName) Then
            PermissionName = method.Name
        End If
    End Sub

    Public Overrides Sub RuntimeInitialize(method As Reflection.MethodBase)
        MyBase.RuntimeInitialize(method)
    End Sub

    Public Overrides Sub OnEntry(args As PostSharp.Aspects.MethodExecutionArgs)
        MyBase.OnEntry(args)
    End Sub
End Class
End Namespace
