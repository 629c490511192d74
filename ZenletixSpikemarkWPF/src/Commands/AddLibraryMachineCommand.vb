' Offers the selected motor for saving into the machine library. It is enabled only while the
' show's selected stagehand is a Motor. On execution it logs the run, wraps that motor in a
' library item, adds the item, and saves the library as the default.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class AddLibraryMachineCommand
    Implements ICommand
#Region "ICommand Members"

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Dim selectedStagehand As Stagehand = Show.Instance.SelectedStagehand
        ' TypeOf on Nothing yields False, so an empty selection disables the command.
        If TypeOf (selectedStagehand) Is Motor Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Handlers are attached to CommandManager.RequerySuggested, so WPF re-runs CanExecute whenever
    ''' it re-queries commands, for example after input or focus changes.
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

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim al As ActivityLog = ActivityLog.Instance
        al.AddLogItem(New LogItem(Me, "Executed", Diagnostics.TraceEventType.Information))
        Dim selectedMotor As Motor = Show.Instance.SelectedStagehand
        MachineLibrary.MachineLibrary.Instance.Add(New MachineLibrary.MachineLibraryItem(selectedMotor))
        ' The library is saved right after every add, so the new item is persisted without a
        ' separate save step.
        MachineLibrary.MachineLibrary.Instance.SaveAsDefaultLibary()
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return "Add Library Machine Command"
    End Function

End Class
End Namespace
