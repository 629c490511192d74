' Shared base for quick cue commands bound to one QuickCueManager. Every such command is disabled
' while the manager's IsEnabled is false. The base listens for the manager's IsEnabled and State
' changes and re-raises CanExecuteChanged, so subclass checks on SequenceStep.State get
' re-evaluated.
Imports ZENLETIX.Logging
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore

Namespace Commands.QuickCueCommands
    Public MustInherit Class BaseQuickCueCommand
        Inherits BaseCommand
        ''' <summary>
        ''' This field is protected so subclasses can both drive the manager and read its
        ''' SequenceStep state.
        ''' </summary>
        Protected ReadOnly _cueManager As QuickCueManager


        Public Sub New(ByVal cueManager As QuickCueManager)
            _cueManager = cueManager
            AddHandler _cueManager.PropertyChanged, AddressOf HandleCueManagerPropertyChanged
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return _cueManager.IsEnabled
        End Function

        Private Sub HandleCueManagerPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "IsEnabled" Then
                RaiseCanExecuteChanged(Me, Nothing)
            End If

            ' Subclass conditions depend on State, so without this branch their buttons would not
            ' refresh on state changes.
            If e.PropertyName = "State" Then
                RaiseCanExecuteChanged(Me, Nothing)
            End If
        End Sub
    End Class
End Namespace
