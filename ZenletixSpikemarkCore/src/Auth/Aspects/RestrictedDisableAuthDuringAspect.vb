Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection
Imports Zenletix.SpikemarkCore.Auth.Attributes
Imports Zenletix.SpikemarkCore.Auth.Permissions

Namespace Auth.Aspects
''' <summary>
''' Subtype of GrantFullAuthDuringAspect, which temporarily disables authorization for the method
''' for any user with authorization for the specified permission. In use, just tag the "DisableAuth" method with this aspect, and set the permission name.
''' </summary>
Public Class RestrictedDisableAuthDuringAspect
    Inherits GrantFullAuthDuringAspect


    Public Property PermissionName As String

    Public Overrides Sub CompileTimeInitialize(method As Reflection.MethodBase, aspectInfo As PostSharp.Aspects.AspectInfo)
        MyBase.CompileTimeInitialize(method, aspectInfo)
        ' The check uses IsNullOrEmpty, so a whitespace-only name is kept as given, unlike the
        ' permissionable aspects.
        If String.IsNullOrEmpty(PermissionName) Then
            PermissionName = method.Name
        End If
    End Sub

    ''' <summary>
    ''' Methods marked NonPermissionable are refused at build time, so this aspect is not applied to
    ''' them.
    ''' </summary>
    Public Overrides Function CompileTimeValidate(method As Reflection.MethodBase) As Boolean
        If method.GetCustomAttribute(Of NonPermissionableAttribute) IsNot Nothing Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub RuntimeInitialize(method As Reflection.MethodBase)
        MyBase.RuntimeInitialize(method)

    End Sub

    ''' <summary>
    ''' A caller holding the permission gets the base behaviour. Any other caller runs with auth
    ''' left as it is, and the tag records that nothing was disabled.
    ''' </summary>
    Public Overrides Sub OnEntry(args As PostSharp.Aspects.MethodExecutionArgs)
        Dim requiredPermissionName = Me.PermissionName
        'First off, if we're already authorized, then this aspect effectively becomes the same as the GrantFullAuthDuringAspect
        If AuthProvider.Instance.IsAuthorized(requiredPermissionName) Then
            MyBase.OnEntry(args)
            Return
        End If
        'Otherwise, assign the tag and leave auth enabled
        args.MethodExecutionTag = New DisableAuthTag With {.DisablingInProgress = False}
    End Sub

    ''' <summary>
    ''' The tag is expected to be a DisableAuthTag. The base cleanup runs only when
    ''' DisablingInProgress is true, so a tag stored as False by OnEntry leaves the outer auth state
    ''' alone.
    ''' </summary>
    Public Overrides Sub OnExit(args As PostSharp.Aspects.MethodExecutionArgs)
        'If auth disabling is in progress, then remove it.
        Dim disableTag = CType(args.MethodExecutionTag, DisableAuthTag)
        If disableTag.DisablingInProgress Then
            MyBase.OnExit(args)
        End If
        'If it's not, we don't want to mess with the auth state since that authorization is inherited from an outside context.
    End Sub
End Class
End Namespace
