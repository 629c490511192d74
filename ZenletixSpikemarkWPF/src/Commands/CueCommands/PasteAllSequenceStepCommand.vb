Imports System
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands
    ''' <summary>
    ''' Adds a copied goable into a sequence step, as PasteCueCommand does for a cue.
    ''' </summary>
    Public Class PasteAllSequenceStepCommand
        Inherits SecuredCommand

        ''' <summary>
        ''' The sequence step that each paste from this command adds into, set once when the command
        ''' is built.
        ''' </summary>
        Private ReadOnly _seqStepVM As SequenceStepVM

        Protected Overrides ReadOnly Property Name As String = "Sequence Step Paste All"

        Public Sub New(ByVal seqStepVM As SequenceStepVM)
            MyBase.New()
            _seqStepVM = seqStepVM
        End Sub

        ''' <summary>
        ''' Both checks read the shared clipboard singleton, so whether this command is enabled
        ''' follows whatever was last copied anywhere in the app.
        ''' </summary>
        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' Any goable view model type on the clipboard enables this. CopyAndAddToSequenceStep
            ' decides what it accepts.
            Return SpikemarkClipboard.Instance.HasData AndAlso GetType(BaseGoableVM).IsAssignableFrom(SpikemarkClipboard.Instance.DataType)
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            ' Availability is checked again through CanExecute before the clipboard is read.
            If (CanExecute(param)) Then
                ' TryCast gives Nothing instead of throwing when the pasted object is not a
                ' BaseGoableVM, and the check below then skips the paste.
                Dim copySeqStepVM As BaseGoableVM = TryCast(SpikemarkClipboard.Instance.Paste(), BaseGoableVM)

                If (copySeqStepVM IsNot Nothing) Then
                    Try
                        copySeqStepVM.CopyAndAddToSequenceStep(_seqStepVM)
                    Catch ex As ArgumentException
                        ' An ArgumentException from the add is shown to the user in a message box,
                        ' naming the step and giving the exception message, instead of leaving the
                        ' command.
                        MsgBox(String.Format("Unable to paste into {0}. {1}", _seqStepVM, ex.Message))
                    End Try
                End If
            End If
        End Sub
    End Class
End Namespace
