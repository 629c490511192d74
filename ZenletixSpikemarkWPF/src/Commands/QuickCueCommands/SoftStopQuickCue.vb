' Requests a soft stop of the quick cue. It is enabled only when the manager is enabled and the
' sequence step reports IsRunning. The base class re-evaluates this whenever the manager's State
' changes.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Namespace Commands.QuickCueCommands
    Public Class SoftStopQuickCue
        Inherits BaseQuickCueCommand

        Public Sub New(ByVal cueManager As QuickCueManager)
            MyBase.New(cueManager)
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyBase.CanExecute(parameter) = False Then
                Return False
            End If
            Return _cueManager.SequenceStep.State.IsRunning

        End Function
        Public Overrides Sub Execute(ByVal param As Object)
            _cueManager.SoftStop()
        End Sub


    End Class
End Namespace
