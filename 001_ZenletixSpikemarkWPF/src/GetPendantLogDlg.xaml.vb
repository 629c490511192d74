Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkWeb

Public Class GetPendantLogDlg

    Public Event GetPenLogResult(result As String)

    Private Sub GetPendantLogDlg_OnLoaded(sender As Object, e As RoutedEventArgs)
        Dim worker As BackgroundWorker = New BackgroundWorker()
        AddHandler worker.DoWork, AddressOf Pendant.GetRemoteLog
        AddHandler worker.RunWorkerCompleted, AddressOf HandleThreadCompletion
        ' The address is read once here and reaches GetRemoteLog as e.Argument.
        worker.RunWorkerAsync(WebServer.Instance.Pendant.PendantIP)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, since the worker was started from Loaded there.
    ''' </summary>
    Private Sub HandleThreadCompletion(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim resultStr As String = e.Result.ToString
        RaiseEvent GetPenLogResult(resultStr)
    End Sub
End Class
