' Runs a pendant firmware update on a background worker when the window loads, showing progress
' text in the bound Status property and reporting the outcome through UpdatePenFirmwareResult. The
' window is its own DataContext, and progress arrives from the PendantFirmwareProgress event.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWeb
Imports Zenletix.SpikemarkWeb.Pendant
Imports Zenletix.SpikemarkWPF.ViewModels

Public Class UpdatePendantFirmware
    Implements INotifyPropertyChanged

    Public Event UpdatePenFirmwareResult(ByVal result As String)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _status As String = ""
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            ' PropertyChanged is raised only when the text actually changes.
            If _status <> value Then
                _status = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
            End If
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        AddHandler PendantFirmwareProgress, AddressOf HandleStatusUpdate
    End Sub

    Private Sub HandleStatusUpdate(sender As Object, e As EventArgs)
        ' The progress text is passed as the sender, not in the event args.
        Status = CType(sender, String)
    End Sub
    Private Sub UpdatePendantFirmware_OnLoaded(sender As Object, e As RoutedEventArgs)
        Dim worker = New BackgroundWorker()
        AddHandler worker.DoWork, AddressOf Pendant.UpdateFirmware
        AddHandler worker.RunWorkerCompleted, AddressOf HandleThreadCompletion
        ' The pendant's IP address is the worker argument that UpdateFirmware receives through
        ' DoWork; RunWorkerCompleted is raised on the thread that started the worker.
        worker.RunWorkerAsync(WebServer.Instance.Pendant.PendantIP)
    End Sub

    Private Sub HandleThreadCompletion(sender As Object, e As RunWorkerCompletedEventArgs)
        ' An exception from UpdateFirmware is reported by its message, since reading e.Result
        ' would rethrow it; the window is not closed here.
        Dim result As String
        If e.Error IsNot Nothing Then
            result = e.Error.Message
        Else
            result = e.Result.ToString()
        End If
        RaiseEvent UpdatePenFirmwareResult(result)
    End Sub
End Class
