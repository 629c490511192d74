' On load, fetches the pendant's remote log on a background thread, then reports the log text, or
' the failure message, through the GetPenLogResult event.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkWeb

Public Class GetPendantLogDlg

    Public Event GetPenLogResult(result As String)

    Private Sub GetPendantLogDlg_OnLoaded(sender As Object, e As RoutedEventArgs)
        Dim worker As BackgroundWorker = New BackgroundWorker()
        AddHandler worker.DoWork, AddressOf Pendant.GetRemoteLog
        AddHandler worker.RunWorkerCompleted, AddressOf HandleThreadCompletion
        ' The pendant IP reaches GetRemoteLog as the DoWork argument.
        worker.RunWorkerAsync(WebServer.Instance.Pendant.PendantIP)
    End Sub

    Private Sub HandleThreadCompletion(sender As Object, e As RunWorkerCompletedEventArgs)
        ' An exception from GetRemoteLog is passed on by its message, since reading e.Result
        ' would rethrow it.
        Dim resultStr As String
        If e.Error IsNot Nothing Then
            resultStr = e.Error.Message
        Else
            resultStr = e.Result.ToString
        End If
        ' Raised on the UI thread, because the worker was started from the Loaded handler.
        RaiseEvent GetPenLogResult(resultStr)
    End Sub
End Class
