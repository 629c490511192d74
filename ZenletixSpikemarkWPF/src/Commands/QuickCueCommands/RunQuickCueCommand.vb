' Starts the loaded quick cue through Go. It is enabled only when the manager is enabled and the
' sequence step reports IsLoaded. The base re-raises CanExecuteChanged on State changes, so the
' button follows those transitions.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Namespace Commands.QuickCueCommands
    Public Class RunQuickCueCommand
        Inherits BaseQuickCueCommand

        Public Sub New(ByVal cueManager As QuickCueManager)
            MyBase.New(cueManager)
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyBase.CanExecute(parameter) = False Then
                Return False
            End If

            Return _cueManager.SequenceStep.State.IsLoaded

        End Function

        Public Overrides Sub Execute(ByVal param As Object)
            _cueManager.Go()
        End Sub
    End Class
End Namespace
