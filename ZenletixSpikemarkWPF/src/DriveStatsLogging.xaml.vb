' Hosts a DriveStatsGraph model built from the playback manager, a movement and the StatsGraph
' control, and forwards the window's events to it: loading the movement, choosing a drive history
' entry, tracking the mouse and zooming. The window itself is the binding source, so XAML reaches
' the model through GraphModel.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports ZENLETIX.SpikemarkCore
Imports ZENLETIX.SpikemarkCore.Movements
Imports ZENLETIX.SpikemarkWPF.Models

''' <summary>
'''     Interaction logic for DriveStatsLogging.xaml
''' </summary>
Partial Public Class DriveStatsLogging : Inherits Window
    Public Property GraphModel As DriveStatsGraph

    Public Sub New(movement As MotorMovement, pbManager As PlaybackManager)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        GraphModel = New DriveStatsGraph(pbManager, movement, StatsGraph)

        DataContext = Me
    End Sub

    Private Sub DriveStatsLogging_OnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub DriveStatsLogging_OnClosing(sender As Object, e As CancelEventArgs)
    End Sub

    Private Sub LoadMovementClick(sender As Object, e As RoutedEventArgs)
        GraphModel.Load()
    End Sub

    Private Sub SelectedMoveStatChanged(sender As Object, e As SelectionChangedEventArgs)
        ' DirectCast throws if the handler is attached to anything but a ListView; a cleared
        ' selection passes -1 on to the model.
        Dim listView As ListView = DirectCast(sender, ListView)
        Dim selectedIndex As Integer = listView.SelectedIndex

        GraphModel.SelectNewDriveHistory(selectedIndex)
    End Sub

    Private Sub HandleMouseMovedOverGraph(sender As Object, e As Input.MouseEventArgs)
        ' The position is taken relative to StatsGraph, so the model receives coordinates in the
        ' graph's own space.
        GraphModel.DrawMouseCursor(e.GetPosition(StatsGraph))
    End Sub

    Private Sub HandleZoomGraphOut(sender As Object, e As RoutedEventArgs)
        GraphModel.ZoomGraphOut()
    End Sub

    Private Sub HandleZoomGraphIn(sender As Object, e As RoutedEventArgs)
        GraphModel.ZoomGraphIn()
    End Sub
End Class
