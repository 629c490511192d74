Imports Zenletix.SpikemarkCore
Namespace Commands
''' <summary>
''' Flips the Active flag of the show's currently selected stagehand each time it runs.
''' </summary>
Public Class ToggleActiveCommand
    Implements System.Windows.Input.ICommand
    ''' <summary>
    ''' Always True, and CanExecuteChanged is never raised, so any control bound to this command
    ''' stays enabled.
    ''' </summary>
    Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        ' CanExecute does not check for a selection, so this does nothing when no stagehand is
        ' selected.
        If Show.Instance.SelectedStagehand Is Nothing Then Return
        ' Reads the current flag and writes back its negation, so True becomes False and False
        ' becomes True.
        Show.Instance.SelectedStagehand.Active = Not (Show.Instance.SelectedStagehand.Active)
    End Sub
    Public Overrides Function ToString() As String
        Return "Toggle Active Command"
    End Function
End Class
End Namespace
