Imports System.Windows
Imports Zenletix.SpikemarkCore.Show
Imports Zenletix.SpikemarkCore.ShowControlOutput

''' <summary>
''' Interaction logic for PosiStageNetDialog.xaml
''' </summary>
Partial Public Class PosiStageNetDialog

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Instance

    End Sub

    Private Sub btnSend_click(sender As Object, e As RoutedEventArgs)
        Dim connection As IShowControlConnection = Instance.PSNController.Connection

        ' This toggles on the connection's IsSending, not the button's state.
        If connection.IsSending Then
            connection.StopSendingMessages()
        Else
            connection.StartSendingMessages()
        End If
    End Sub
End Class
