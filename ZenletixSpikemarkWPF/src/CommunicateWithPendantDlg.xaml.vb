Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWeb

''' <summary>
''' Runs a pendant operation on a BackgroundWorker and reports its result through GetPenComResult.
''' </summary>
Public Class CommunicateWithPendantDlg

    Public Delegate Sub GetPenComResultEventHandler(ByVal result As String)
    Public Event GetPenComResult As GetPenComResultEventHandler

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub GetLog()
        Dim bW As New System.ComponentModel.BackgroundWorker()
        AddHandler bW.DoWork, AddressOf Pendant.GetRemoteLog
        AddHandler bW.RunWorkerCompleted, AddressOf HandleThreadCompletion
        ' The pendant IP reaches the DoWork handler as e.Argument.
        bW.RunWorkerAsync(WebServer.Instance.Pendant.PendantIP)
    End Sub

    Public Sub Reboot()
        Dim bW As New System.ComponentModel.BackgroundWorker()
        AddHandler bW.DoWork, AddressOf Pendant.Reboot
        AddHandler bW.RunWorkerCompleted, AddressOf HandleThreadCompletion
        bW.RunWorkerAsync(WebServer.Instance.Pendant.PendantIP)
    End Sub

    Public Sub Shutdown()
        Dim bW As New System.ComponentModel.BackgroundWorker()
        AddHandler bW.DoWork, AddressOf Pendant.Shutdown
        AddHandler bW.RunWorkerCompleted, AddressOf HandleThreadCompletion
        bW.RunWorkerAsync(WebServer.Instance.Pendant.PendantIP)
    End Sub


    Private Sub HandleThreadCompletion(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        ' Whatever the DoWork handler set as e.Result is passed on as text. An exception from it
        ' is passed on by its message, since reading e.Result would rethrow it.
        Dim resultText As String
        If e.Error IsNot Nothing Then
            resultText = e.Error.Message
        Else
            resultText = e.Result.ToString()
        End If

        RaiseEvent GetPenComResult(resultText)

    End Sub


End Class
