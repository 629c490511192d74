Imports System.Windows
Imports Zenletix.SpikemarkCore.ShowControlOutput

Public Class UDPShowControlDialog

#Region "Constructors"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = SpikemarkCore.Show.Instance

    End Sub

#End Region

    ''' <summary>
    ''' The toggle follows the connection's current IsSending state, not the button's checked state,
    ''' so the two can drift apart if sending changes elsewhere.
    ''' </summary>
    Private Sub btnSend_Click_1(sender As Object, e As RoutedEventArgs)
        ' DirectCast throws InvalidCastException if UDPController is not a
        ' BaseCommunicationController.
        Dim Conn As IShowControlConnection = DirectCast(SpikemarkCore.Show.Instance.UDPController, BaseCommunicationController).Connection
        If Conn.IsSending Then
            Conn.StopSendingMessages()
        Else
            Conn.StartSendingMessages()
        End If
    End Sub

End Class
