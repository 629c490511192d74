' Wraps a PlaybackUpdateAction so a cue's sequence step can show and edit it, exposing its target
' playback, property name and value as the label strings the base class declares. Changes on the
' backing action arrive through HandleActionPropertyChanged, which turns backing property names
' into notifications for the matching label properties so bound views refresh. The getters that
' reach the action through BackingPlaybackUpdateAction need a backing action of that exact type.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.SpikemarkActions
    Public Class PlaybackUpdateActionVM
        Inherits BaseSpikemarkActionVM(Of Playback)

        Public Sub New()
            ' Passes Nothing for all three arguments, so an instance built this way has no backing
            ' action until one is supplied, and GetOrCreateNewSpikemarkAction hands out a fresh
            ' PlaybackUpdateAction instead.
            Me.New(Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(spikemarkAction As PlaybackUpdateAction, stagehandSource As IList(Of StagehandVM), playbackManager As IPlaybackManager)
            MyBase.New(spikemarkAction, stagehandSource, playbackManager)
            Me.PasteCmd = New PasteSameGoableCommand(Of PlaybackUpdateActionVM)(Me)
            Me.PlaybackManager = playbackManager
        End Sub

        Public Overrides Property PasteCmd As Input.ICommand

        Public Property PlaybackManager As IPlaybackManager

        Public ReadOnly Property BackingPlaybackUpdateAction As PlaybackUpdateAction
            Get
                ' TryCast yields Nothing when the backing action is missing or of another type,
                ' and Playback, IntValue and SelectedPropertyName then fail on the dereference, so
                ' they require a PlaybackUpdateAction behind this view model.
                Return TryCast(BackingSpikemarkAction, PlaybackUpdateAction)
            End Get
        End Property

        Public ReadOnly Property Playback As Playback
            Get
                Return BackingPlaybackUpdateAction.TargetPlayback
            End Get
        End Property

        Public ReadOnly Property IntValue As Integer
            Get
                Return CInt(BackingPlaybackUpdateAction.SetPropertyValue)
            End Get
        End Property

        Public ReadOnly Property SelectedPropertyName As String
            Get
                Return BackingPlaybackUpdateAction.SetActionableName
            End Get
        End Property

        Public Overrides ReadOnly Property TargetPropertyLabel As String
            Get
                Return SelectedPropertyName
            End Get
        End Property

        ' Value type depends on what property of which object is being updated
        Public Overrides ReadOnly Property TargetValueLabel As String
            Get
                Return IntValue.ToString
            End Get
        End Property

        Public Overrides ReadOnly Property TargetObjectTypeLabel As String
            Get
                ' A single space, not an empty string, stands in when no playback is targeted;
                ' with a playback numbered 3 the label reads "Playback 3's".
                Return If(Playback Is Nothing, " ", $"Playback {Playback.Number}'s")
            End Get
        End Property


        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            Return New PlaybackUpdateActionEditorVM(Me)
        End Function

        ' Determines what properties will set off notifying a cue updating
        Protected Overrides Sub HandleActionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(BackingPlaybackUpdateAction.TargetPlayback) Then
                MyBase.NotifyPropertyChanged(NameOf(TargetObjectLabel))
                ' The quoted label names must match the overridden property names exactly, because
                ' a misspelled name raises a notification that no binding listens for.
                MyBase.NotifyPropertyChanged($"TargetObjectTypeLabel")
            End If

            If e.PropertyName = NameOf(BackingPlaybackUpdateAction.SetPropertyValue) Then
                MyBase.NotifyPropertyChanged($"TargetValueLabel")
            End If

            If e.PropertyName = NameOf(BackingPlaybackUpdateAction.SetActionableName) Then
                MyBase.NotifyPropertyChanged($"TargetPropertyLabel")
            End If
        End Sub

        Public Overrides Function GetOrCreateNewSpikemarkAction() As BaseSpikemarkAction(Of Playback)
            If BackingSpikemarkAction Is Nothing Then
                ' The new action is returned but not stored, so each call made while no backing
                ' action exists gives a different instance.
                Return New PlaybackUpdateAction
            End If
            Return MyBase.BackingSpikemarkAction
        End Function

        Public Overrides Function ToString() As String
            If BackingSpikemarkAction Is Nothing Then
                Return "Playback Update Action VM"
            Else
                ' With a backing action named "Raise", this returns "Raise VM".
                Return $"{BackingSpikemarkAction.Name} VM"
            End If
        End Function
    End Class
End Namespace
