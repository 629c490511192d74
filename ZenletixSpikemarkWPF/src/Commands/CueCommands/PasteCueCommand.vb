Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
    Public Class PasteCueCommand
        Inherits SecuredCommand

        Private _cueVM As CueVM

        Protected Overrides ReadOnly Property Name As String = "Paste Cue"

        Public Sub New(ByVal cueVM As CueVM)
            MyBase.New()
            _cueVM = cueVM
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' Any clipboard type derived from BaseGoableVM enables this. Only
            ' PasteSameGoableCommand demands an exact type.
            Return SpikemarkClipboard.Instance.HasData AndAlso GetType(BaseGoableVM).IsAssignableFrom(SpikemarkClipboard.Instance.DataType)
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            ' Nothing is pasted if the clipboard contents changed after the command was enabled.
            If (CanExecute(param)) Then
                Dim copyCueVM As BaseGoableVM = TryCast(SpikemarkClipboard.Instance.Paste(), BaseGoableVM)

                If (copyCueVM IsNot Nothing) Then
                    Try
                        copyCueVM.CopyAndAddToCue(_cueVM)
                    Catch ex As Exception
                        MsgBox(String.Format("Unable to paste into {0}. {1}", _cueVM, ex.Message))
                    End Try
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Overwrites an existing goable's backing data with a copied goable of exactly type T.
    ''' </summary>
    Public Class PasteSameGoableCommand(Of T As BaseGoableVM)
        Inherits SecuredCommand

        Private ReadOnly _goableVM As T

        Protected Overrides ReadOnly Property Name As String = "Paste Goable"

        Public Sub New(ByVal goableVM As T)
            MyBase.New()
            _goableVM = goableVM
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' The clipboard type must be exactly T. A subclass or base class of T leaves the
            ' command disabled.
            Return SpikemarkClipboard.Instance.HasData AndAlso SpikemarkClipboard.Instance.DataType Is GetType(T)
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            ' CanExecute is not re-checked here. A clipboard item that is not a T is skipped by
            ' the Nothing test below.
            Dim copyGoableVM As T = TryCast(SpikemarkClipboard.Instance.Paste(), T)

            If (copyGoableVM IsNot Nothing) Then
                Try
                    _goableVM.BackingGoable.CopyFrom(copyGoableVM.BackingGoable)
                Catch e As ArgumentException
                    'Swallow it for now. The paste button in the goableEditorPane won't render unless there is something
                    'on the clipboard for it to paste, but we don't want to disable it if the type of the clipboard
                    'contents doesn't match the type of the goableVM, because that would be hard to tell the user.
                End Try
            End If
        End Sub
    End Class
End Namespace
