Imports System.Windows
Imports Zenletix.SpikemarkCore.ShowControlOutput
Public Class WatchoutDialog

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Zenletix.SpikemarkCore.Show.Instance
    End Sub

    ''' <summary>
    ''' Toggles from the connection's IsSending state, not from the button's IsChecked, so each
    ''' click flips whatever the connection is currently doing.
    ''' </summary>
    Private Sub btnSend_Click_1(sender As Object, e As RoutedEventArgs)
        Dim watchoutcontroller As IShowControlConnection = Zenletix.SpikemarkCore.Show.Instance.WatchoutController.Connection
        If watchoutcontroller.IsSending Then
            watchoutcontroller.StopSendingMessages()
        Else
            watchoutcontroller.StartSendingMessages()
        End If
    End Sub
End Class
