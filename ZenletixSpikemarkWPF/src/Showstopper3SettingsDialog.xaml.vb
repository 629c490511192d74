Imports System.Windows
Imports Zenletix.SpikemarkCore.ShowstopperNet

''' <summary>
''' Interaction logic for Showstopper3SettingsDialog.xaml
''' </summary>
Partial Public Class Showstopper3SettingsDialog

    Private _showstopperNet As ShowstopperNet

    Public Sub New(showstopperNet As ShowstopperNet)
        InitializeComponent()
        _showstopperNet = showstopperNet
        ' The XAML bindings resolve against the passed ShowstopperNet itself, so the dialog shows
        ' that object's live state rather than a copy.
        Me.DataContext = _showstopperNet
    End Sub

    Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub BtnConnect_OnClick(sender As Object, e As RoutedEventArgs)
        ' Connect and Disconnect act on the shared instance at once; the Close button does not
        ' undo them.
        _showstopperNet.Connect()
    End Sub

    Private Sub BtnDisconnect_OnClick(sender As Object, e As RoutedEventArgs)
        _showstopperNet.Disconnect()
    End Sub
End Class
