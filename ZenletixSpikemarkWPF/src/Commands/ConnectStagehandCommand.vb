' Connects the selected stagehand's connection and is enabled whenever any stagehand is selected.
' The constructor relays CommandManager.RequerySuggested as this command's own CanExecuteChanged
' event, so its availability tracks WPF's requery cycle. The handler is kept in a field for the
' command's lifetime.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class ConnectStagehandCommand
    Implements ICommand

#Region "ICommand Members"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return Not (Show.Instance.SelectedStagehand Is Nothing)
    End Function

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    ' CommandManager keeps only a weak reference to this handler, so it is held here.
    Private ReadOnly _requerySuggestedHandler As EventHandler

    Public Sub New()
        _requerySuggestedHandler = AddressOf OnRequerySuggested
        AddHandler CommandManager.RequerySuggested, _requerySuggestedHandler
    End Sub

    Private Sub OnRequerySuggested(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each global requery suggestion is re-raised here, so bound controls run CanExecute
        ' again.
        RaiseEvent CanExecuteChanged(Me, e)
    End Sub

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim al As ActivityLog = ActivityLog.Instance
        al.AddLogItem(New LogItem(Me, "Executed", Diagnostics.TraceEventType.Information))
        ' This call relies on CanExecute having ensured that a stagehand is selected. The log
        ' entry is written before Connect runs, so it remains even if Connect throws.
        Show.Instance.SelectedStagehand.Connection.Connect()
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return "Connect Stagehand Command"
    End Function
End Class
End Namespace
