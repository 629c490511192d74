' Opens a group-motion dialog seeded with the selected motor. The command is enabled only while
' the selected stagehand is a Motor, and WPF's CommandManager requery cycle re-evaluates whether
' it is available.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class AddMotorToGroupCommand
    Implements ICommand

#Region "ICommand Members"
    ''' <summary>
    ''' Forwarding subscriptions to CommandManager.RequerySuggested lets WPF re-run CanExecute after
    ''' input or focus activity that follows a selection change. Raising the event calls
    ''' InvalidateRequerySuggested, which asks every command for a fresh query.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Dim selectedStagehand As Stagehand = Show.Instance.SelectedStagehand
        If TypeOf (selectedStagehand) Is Motor Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' The implicit narrowing from Stagehand to Motor relies on CanExecute having confirmed the
        ' type first.
        Dim selectedMotor As Motor = Show.Instance.SelectedStagehand
        Dim groupForm As GroupMotionDialog
        groupForm = New GroupMotionDialog(selectedMotor)
        ' Show opens the dialog modelessly, so Execute returns immediately while the dialog stays
        ' open.
        groupForm.Show()
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return "Add Motor To Group Command"
    End Function

End Class
End Namespace
