' Moves the go button's loaded cue back to the previous one. Like the next-cue command, it is
' enabled only while a current selection is set.
Imports Zenletix.SpikemarkCore
Namespace Commands.CueCommands
Public Class PrevCueCommand : Inherits BaseCueCommand
    Public Sub New(ByVal cueSelectionManager As ICueSelectionManager)
        MyBase.New(cueSelectionManager)
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        Return _cueSelectionManager.IsCurrentSelectionSet
    End Function

    Public Overrides Sub Execute(ByVal parameter As Object)
        ' The entry is logged first, and then the selection manager does the actual stepping back.
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
        _cueSelectionManager.LoadPreviousForGoButton()
    End Sub

    Public Overrides Function ToString() As String
        Return "Previous Cue Command"
    End Function
End Class
End Namespace
