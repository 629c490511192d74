' Makes AuthProvider.Instance.OverrideUniversalPermission True for the duration of the target
' method, then restores the previous value. The saved value travels in the per-call
' MethodExecutionTag. Because of this, nested calls unwind correctly: the inner exit puts back
' True and the outer exit puts back the original value.
Imports Zenletix.SpikemarkCore.Auth.Attributes
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Serialization

Namespace Auth.Aspects
<PSerializable>
Public Class GrantFullAuthDuringAspect : Inherits OnMethodBoundaryAspect

    ''' <summary>
    ''' Per-invocation state carried from OnEntry to OnExit or OnException.
    ''' </summary>
    Protected Structure DisableAuthTag
        Public Property OriginalUniversalPermission() As Boolean
        Public Property DisablingInProgress() As Boolean
    End Structure

    Public Sub New()
    End Sub


    Public Overrides Sub OnEntry(ByVal args As MethodExecutionArgs)
        Dim argDisableAuthTag As New DisableAuthTag With {
            .OriginalUniversalPermission = AuthProvider.Instance.OverrideUniversalPermission,
            .DisablingInProgress = True
        }
        ' The old value is captured before the flag is overwritten, so it can be restored
        ' afterwards.
        args.MethodExecutionTag = argDisableAuthTag
        AuthProvider.Instance.OverrideUniversalPermission = True
    End Sub

    Public Overrides Sub OnExit(ByVal args As MethodExecutionArgs)
        Dim argDisableAuthTag As DisableAuthTag = DirectCast(args.MethodExecutionTag, DisableAuthTag)
        AuthProvider.Instance.OverrideUniversalPermission = argDisableAuthTag.OriginalUniversalPermission
    End Sub

    ''' <summary>
    ''' Restoring on the exception path keeps a thrown error from leaving full authorization
    ''' switched on.
    ''' </summary>
    Public Overrides Sub OnException(ByVal args As MethodExecutionArgs)
        Dim argDisableAuthTag As DisableAuthTag = DirectCast(args.MethodExecutionTag, DisableAuthTag)
        AuthProvider.Instance.OverrideUniversalPermission = argDisableAuthTag.OriginalUniversalPermission
    End Sub

End Class
End Namespace
