' Lays out one PlaybackControl per playback side by side in grdPlaybacks, each in its own
' star-width column. _playbackControls holds the same controls in column order. Setting
' PlaybackManager rebuilds everything: InitPlaybacks creates the controls and their view models,
' StuffPlaybacksIntoGrid places them, and Playbacks_CollectionChanged then tracks later additions,
' removals and resets. Set CueCommands before PlaybackManager, because each view model receives
' _cueCommands only when it is created.
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls
Partial Public Class PlaybacksControl
    Inherits UserControl

    ''' <summary>
    ''' The last element is always the rightmost control, whose margin changes when another control
    ''' is appended.
    ''' </summary>
    Private ReadOnly _playbackControls As List(Of PlaybackControl)
    ''' <summary>
    ''' A zero right edge makes neighbouring controls share a single 4-unit gap.
    ''' </summary>
    Private ReadOnly _playbackMargin As Thickness = New Thickness(4, 4, 0, 4)
    ''' <summary>
    ''' Only the rightmost control closes the right edge.
    ''' </summary>
    Private ReadOnly _lastPlaybackMargin As Thickness = New Thickness(4, 4, 4, 4)

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _playbackControls = New List(Of PlaybackControl)()
    End Sub

    Private _playbackManager As IPlaybackManager

    Public Property PlaybackManager() As IPlaybackManager
        Get
            Return Me._playbackManager
        End Get
        Set(ByVal value As IPlaybackManager)
            ' The reference check stops reassigning the same manager from rebuilding the grid.
            If Not Object.ReferenceEquals(_playbackManager, value) Then
                _playbackManager = value
                ' Clearing the grid, its columns and the list first makes rebuilt column indices
                ' start again at 0.
                grdPlaybacks.Children.Clear()
                grdPlaybacks.ColumnDefinitions.Clear()
                _playbackControls.Clear()
                InitPlaybacks()
                StuffPlaybacksIntoGrid()
                ' Removing before adding keeps a single subscription when the manager is
                ' reassigned. The subscription is to Show.Instance.Playbacks, whichever manager is
                ' assigned.
                RemoveHandler Show.Instance.Playbacks.CollectionChanged, AddressOf Playbacks_CollectionChanged
                AddHandler Show.Instance.Playbacks.CollectionChanged, AddressOf Playbacks_CollectionChanged
                ' Do NOT invalidate the command manager.
                ' It was causing infinite loops in the WPF framework, and when I would hit F5 to update cues, 
                ' it wouldn't successfully complete. This might be because the playback stuff happens synchronously.
            End If
        End Set
    End Property

    Private _cueCommands As CueCommands
    Public Property CueCommands() As CueCommands
        Get
            Return Me._cueCommands
        End Get
        Set(ByVal value As CueCommands)
            If Not Object.ReferenceEquals(_cueCommands, value) Then
                _cueCommands = value

                ' View models that already exist keep the commands they were given; this only asks
                ' WPF to re-query CanExecute.
                CommandManager.InvalidateRequerySuggested()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Needs PlaybackManager set and appends to _playbackControls. With three playbacks, the first
    ''' two get (4,4,0,4) and the third (4,4,4,4); with none, nothing is created.
    ''' </summary>
    Public Sub InitPlaybacks()
        Dim last As PlaybackControl = Nothing

        For Each play In Me.PlaybackManager.Playbacks
            Dim playbackControl = New PlaybackControl With _
                            {
                                .Margin = _playbackMargin,
                                .DataContext = New PlaybackControlVM(play, _cueCommands)
                            }

            Me._playbackControls.Add(playbackControl)
            last = playbackControl
        Next

        If last IsNot Nothing Then
            last.Margin = _lastPlaybackMargin
        End If
    End Sub

    ''' <summary>
    ''' Each control takes the newest column's index, so three controls go to columns 0, 1 and 2,
    ''' each with an equal star share.
    ''' </summary>
    Public Sub StuffPlaybacksIntoGrid()
        For Each playbackControl In _playbackControls

            Dim columnDefinition = New ColumnDefinition With _
                                       {
                                           .Width = New GridLength(1, GridUnitType.Star)
                                       }
            grdPlaybacks.ColumnDefinitions.Add(columnDefinition)
            Grid.SetColumn(playbackControl, grdPlaybacks.ColumnDefinitions.Count - 1)
            grdPlaybacks.Children.Add(playbackControl)
        Next
    End Sub

    ''' <summary>
    ''' Only the first item of NewItems or OldItems is handled.
    ''' </summary>
    Private Sub Playbacks_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            Dim playback = DirectCast(e.NewItems(0), Playback)
            Dim playbackControl = New PlaybackControl With _
                    {
                        .Margin = _lastPlaybackMargin,
                        .DataContext = New PlaybackControlVM(playback, _cueCommands)
                    }
            ' The previous rightmost control loses its right margin now that it has a neighbour.
            If _playbackControls.Count > 0 Then
                _playbackControls.Last().Margin = _playbackMargin
            End If
            _playbackControls.Add(playbackControl)

            Dim columnDefinition As New ColumnDefinition With _
                        {
                            .Width = New GridLength(1, GridUnitType.Star)
                        }
            grdPlaybacks.ColumnDefinitions.Add(columnDefinition)
            Grid.SetColumn(playbackControl, grdPlaybacks.ColumnDefinitions.Count - 1)
            grdPlaybacks.Children.Add(playbackControl)
        End If
        If e.Action = NotifyCollectionChangedAction.Remove Then
            Dim playback = DirectCast(e.OldItems(0), Playback)
            ' Controls are matched by playback number, and Find returns the first match.
            Dim playbackControl = _playbackControls.Find(Function(pc) DirectCast(pc.DataContext, PlaybackControlVM).PlaybackNumber = playback.Number)
            If playbackControl IsNot Nothing Then
                grdPlaybacks.Children.Remove(playbackControl)
                _playbackControls.Remove(playbackControl)

                ' The column is kept and set to Auto so, having no child, it shrinks to zero width
                ' while other controls keep their column indices.
                Dim column = Grid.GetColumn(playbackControl)
                grdPlaybacks.ColumnDefinitions(column).Width = GridLength.Auto
            End If
        End If
        If e.Action = NotifyCollectionChangedAction.Reset Then
            grdPlaybacks.Children.Clear()
            grdPlaybacks.ColumnDefinitions.Clear()
            _playbackControls.Clear()
        End If
    End Sub
End Class
End Namespace
