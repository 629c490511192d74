' Unloads the quick cue. It uses the same enabling rule as RunQuickCueCommand: the manager must be
' enabled and the sequence step must report IsLoaded. The base refreshes that rule when the
' manager's State changes.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Namespace Commands.QuickCueCommands
    Public Class UnloadQuickCueCommand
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
            _cueManager.Unload()
        End Sub
    End Class
End Namespace
