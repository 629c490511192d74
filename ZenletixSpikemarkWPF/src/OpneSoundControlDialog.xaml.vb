Imports System.Windows

Public Class OpenSoundControlDialog
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = SpikemarkCore.Show.Instance

    End Sub

    Private Sub btnSend_click(sender As Object, e As RoutedEventArgs)
        ' The CType throws if OSCController is not a BaseCommunicationController.
        Dim con As SpikemarkCore.ShowControlOutput.IShowControlConnection = CType(SpikemarkCore.Show.Instance.OSCController, SpikemarkCore.ShowControlOutput.BaseCommunicationController).Connection
        ' The branch follows the connection's IsSending flag, not the ToggleButton's checked
        ' state.
        If con.IsSending = True Then
            con.StopSendingMessages()
        Else
            con.StartSendingMessages()
        End If


    End Sub
End Class
