' Creates a new Modbus effect in the show's stagehand collection and makes it the selected
' stagehand, logging each run. The command is blocked while the show is in run-only mode.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class AddModbusEffectCommand
    Implements ICommand

#Region "ICommand Members"

    ''' <summary>
    ''' Declared to satisfy ICommand; no code in this class raises it.
    ''' </summary>
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim al As ActivityLog = ActivityLog.Instance
        al.AddLogItem(New LogItem(Me, "Executed", Diagnostics.TraceEventType.Information))
        ' The returned effect replaces the previous selection as soon as it is created.
        Show.Instance.SelectedStagehand = Show.Instance.Stagehands.AddNewModbusEffect()
    End Sub

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    Public Overrides Function ToString() As String
        Return "Add Modbus Effect Command"
    End Function

End Class
End Namespace
