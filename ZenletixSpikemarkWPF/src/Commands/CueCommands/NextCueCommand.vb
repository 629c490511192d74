' Advances the go button's loaded cue to the next one. The command is enabled only while the
' selection manager reports a current selection.
Imports Zenletix.SpikemarkCore
Namespace Commands.CueCommands
Public Class NextCueCommand : Inherits BaseCueCommand
    Public Sub New(ByVal cueSelectionManager As ICueSelectionManager)
        MyBase.New(cueSelectionManager)
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        Return _cueSelectionManager.IsCurrentSelectionSet
    End Function

    Public Overrides Sub Execute(ByVal parameter As Object)
        ' The log entry is added before the load, so it is recorded even if loading the next cue
        ' fails.
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
        _cueSelectionManager.LoadNextForGoButton()
    End Sub

    Public Overrides Function ToString() As String
        Return "Next Cue Command"
    End Function

End Class
End Namespace
