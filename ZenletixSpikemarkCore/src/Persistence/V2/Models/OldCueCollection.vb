' Keeps a list of cues on top of MovementCollection and reports changes to them through its own
' events. Adding a cue subscribes to its PropertyChanged, logs the addition and raises CueAdded.
' Removing a cue first purges any cue links that reference it, then detaches the handler and
' raises CueRemoved. A cue whose ID changes is spliced out of its neighbour chain and reinserted
' before CueUpdated is raised. The four providers are fixed at construction, and the parameterless
' and Show constructors let one Show fill every role.
Imports System.ComponentModel
Imports ZENLETIX.Logging

#Disable Warning BC42105 ' Function doesn't return a value on all code paths

Namespace Persistence.V2.Models
    Public Class OldCueCollection
        Inherits MovementCollection

        Public Delegate Sub CueAddedEventHandler(oldCue As OldCue)
        Public Event CueAdded As CueAddedEventHandler

        Public Delegate Sub CueRemovedEventHandler(oldCue As OldCue)
        Public Event CueRemoved As CueRemovedEventHandler

        Public Delegate Sub CueCollectionResetEventHandler()
        Public Event CueCollectionReset As CueCollectionResetEventHandler

        Public Delegate Sub CueUpdatedEventHandler(oldCue As OldCue, e As PropertyChangedEventArgs)
        ''' <summary>
        ''' Forwards each PropertyChanged from a held cue, passing on its original event arguments.
        ''' </summary>
        Public Event CueUpdated As CueUpdatedEventHandler

        Private ReadOnly _fxProvider As IFxProvider
        Private ReadOnly _cueLinkProvider As Models.CueLinks.ICueLinkProvider
        Private ReadOnly _presetProvider As IPresetProvider
        Private ReadOnly _stagehandProvider As IStagehandProvider

        ''' <summary>
        ''' Builds a fresh Show and uses it for all four provider roles.
        ''' </summary>
        Public Sub New()
            Me.New(New Show())
        End Sub

        Public Sub New(s As Show)
            Me.New(s, s, s, s)
        End Sub

        Public Sub New(fx As IFxProvider, link As Models.CueLinks.ICueLinkProvider, preset As IPresetProvider, stagehands As IStagehandProvider)
            MyBase.New()
            _fxProvider = fx
            _cueLinkProvider = link
            _presetProvider = preset
            _stagehandProvider = stagehands
        End Sub

        Public Overrides Sub Clear()

            ' Works on a snapshot of the moves. Links are purged and the handler detached for each
            ' cue, but only the single CueCollectionReset event is raised, not CueRemoved.
            For Each m In _moves.ToList
                RemoveCue(m)
                RemoveHandler m.PropertyChanged, AddressOf HandlePropertyChanged
            Next

            ActivityLog.LogInfo(Me, "Cue collection reset")

            MyBase.Clear()

            RaiseEvent CueCollectionReset()

        End Sub

        Public Overrides Sub Add(m As OldMovement)

            MyBase.Add(m)
            RaiseAddEvents(m)

        End Sub

        Public Overrides Sub InsertOrdered(m As OldMovement)

            MyBase.InsertOrdered(m)
            RaiseAddEvents(m)

        End Sub

        Private Sub RaiseAddEvents(m As OldMovement)
            AddHandler m.PropertyChanged, AddressOf HandlePropertyChanged

            ActivityLog.LogInfo(Me, $"Added {m.ToString}")
            RaiseEvent CueAdded(m)
        End Sub

        Public Overrides Function Remove(m As OldMovement) As Boolean
            'loop through Cue links, and remove any link with a parent or child cue of the one to be removed

            'Unlink parent and child
            RemoveCue(m)

            ' Links are purged, the handler detached and CueRemoved raised even when the base
            ' removal returns False.
            Dim removed = MyBase.Remove(m)

            RemoveHandler m.PropertyChanged, AddressOf HandlePropertyChanged

            ActivityLog.LogInfo(Me, $"Removed {m}")

            RaiseEvent CueRemoved(m)

            Return removed

        End Function

        Private Sub ReLinkList(oldCue As OldCue)
            ' Captures Previous before rewiring, then joins the two neighbours to each other, so
            ' the cue is out of the chain before InsertMovement places it again.
            Dim prev = oldCue.Previous
            oldCue.Next_.Previous = oldCue.Previous
            prev.Next_ = oldCue.Next_
            Me.InsertMovement(oldCue)

        End Sub

        Private Sub RemoveCue(m As OldMovement)
            'loop through Cue links, and remove any link with a parent or child cue of the one to be removed
            For i = _cueLinkProvider.Links.Count - 1 To 0 Step -1
                Dim l = _cueLinkProvider.Links(i)
                If l.ChildOldCue Is m Or l.ParentOldCue Is m Then
                    _cueLinkProvider.Links.Remove(l)
                End If
            Next

            'remove cue from Fx input actions
            For Each fx In _fxProvider.GetFxs(Nothing)
                RemoveCueFromInputActionList(fx, 1, fx.Input1Actions, m)
                RemoveCueFromInputActionList(fx, 2, fx.Input2Actions, m)
                RemoveCueFromInputActionList(fx, 3, fx.Input3Actions, m)
                RemoveCueFromInputActionList(fx, 4, fx.Input4Actions, m)
            Next

        End Sub

        Private Sub RemoveCueFromInputActionList(fx As Fx, inputNum As Integer, inputActions As ObjectModel.ObservableCollection(Of FxActions.IFXAction), oldCueToRemove As OldCue)

        End Sub

        Private Sub HandlePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Relinking happens before CueUpdated, so subscribers see the cue already reinserted.
            ' A sender that isn't an OldCue makes CType throw.
            If e.PropertyName = "ID" Then ReLinkList(CType(sender, OldCue))
            RaiseEvent CueUpdated(CType(sender, OldCue), e)
        End Sub

    End Class

End Namespace
