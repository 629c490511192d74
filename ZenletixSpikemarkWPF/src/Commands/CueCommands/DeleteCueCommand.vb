' Deletes a cue from the show's cue list, but only while the cue is neither loaded nor running. It
' refuses if any child trigger's executee is a Sequence with secondary executors, which it reports
' as the trigger belonging to a preset. The constructor subscribes to the cue's PropertyChanged so
' that State changes re-raise CanExecuteChanged. After a deletion, every open MovementEditorWindow
' is given a NullGoableEditorVM.
Imports System
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Stagehands
Imports System.Collections.Generic
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Ab3d.Controls
Imports ZENLETIX.Logging

Namespace Commands.CueCommands
    Public Class DeleteCueCommand
        Inherits SecuredCommand

        ''' <summary>
        ''' Set once at construction; it is both the cue to delete and the source of the state
        ''' notifications.
        ''' </summary>
        Private _cue As Cue

        Protected Overrides ReadOnly Property Name As String = "Delete Cue"

        Public Sub New(ByVal cue As Cue)
            MyBase.New()
            _cue = cue

            ' Without this subscription, controls bound to the command would not re-evaluate when
            ' the cue loads, runs or stops.
            AddHandler _cue.PropertyChanged, AddressOf HandleCuePropertyChanged
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' For example, a cue that is loaded but not running still returns False.
            Return Not (_cue.State.IsLoaded OrElse _
                        _cue.State.IsRunning)
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            'Check for a child trigger executee belonging to a preset.
            For Each trigger As Triggers.PlaybackGoTrigger In _cue.Children
                Dim seq As Sequence = TryCast(trigger.Executee, Sequence)
                ' A nonzero count stops the deletion at the first offending child, before anything
                ' is logged or removed.
                If (seq IsNot Nothing AndAlso seq.SecondaryExecutorCount() <> 0) Then
                    ActivityLog.LogWarn("Delete cue command", "Can't delete cue while it's child trigger is part of a preset")
                    MsgBox("Cannot delete cue while its child trigger is part of a preset. Delete the preset first.", , "Spikemark")
                    Exit Sub
                End If
            Next

            ActivityLog.LogInfo("Remove Cue Command", String.Format("deleting cue {0}", _cue.CueNumber))
            ' Reached only after every child has passed the preset check.
            Show.Instance.Cues.Remove(_cue)

            'If the sequence shown in a movement editor is deleted, clear the editor so it can no longer be edited.
            ClearOpenMovementEditorWindows()
        End Sub

        Private Sub HandleCuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If (e.PropertyName = "State") Then
                ' Only State feeds SecureCanExecute, so changes to other properties are ignored.
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

        Private Sub ClearOpenMovementEditorWindows()
            ' Every movement editor window is cleared, not only one showing this cue's sequence.
            For Each win As Window In Application.Current.Windows
                If (TypeOf win Is MovementEditorWindow) Then
                    DirectCast(win, MovementEditorWindow).Content = New NullGoableEditorVM
                End If
            Next
        End Sub
    End Class
End Namespace
