' Keeps an ordered list of cue links, refuses a second link joining the same parent and child cue
' instances, and reports changes as events. Add, RemoveAt and the indexer all go through Insert
' and Remove. Those two hook or unhook the link's handlers, log, then raise IsDirty, the specific
' add or remove event and CollectionChanged, in that order. Clear instead deactivates all links in
' one pass and raises a single reset. While a link is held, its dirty and property changes are
' relayed as IsDirty and LinkUpdated.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Exceptions
Imports ZENLETIX.Logging

Namespace Persistence.V2.Models.CueLinks
Public Class CueLinkCollection
    Implements Specialized.INotifyCollectionChanged
    Implements IList(Of BaseCueLink)
#Region "Properties"

    Public Event LinkAdded(link As BaseCueLink)
    Public Event LinkRemoved(link As BaseCueLink)
    Public Event LinkCollectionReset()
    Public Event IsDirty()
    Public Event LinkUpdated(link As BaseCueLink, e As PropertyChangedEventArgs)
    Public Event CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Implements Specialized.INotifyCollectionChanged.CollectionChanged

    Private ReadOnly _links As New List(Of BaseCueLink)
    Private _IsReadOnly As Boolean

#End Region

#Region "Modifiers"

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of BaseCueLink).IsReadOnly
        Get
            Return _IsReadOnly
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of BaseCueLink).Count
        Get
            Return _links.Count()
        End Get
    End Property

    Public Property Item(index As Integer) As BaseCueLink Implements IList(Of BaseCueLink).Item
        Get
            Return _links(index)
        End Get
        Set(Value As BaseCueLink)
            Dim oldLink = _links(index)
            ' Re-setting the same instance does nothing, so the link is not deactivated and
            ' re-added.
            If Value Is oldLink Then Return
            ' The duplicate check is skipped when the replacement joins the same parent and child
            ' as the link it replaces, since that link is about to go. For example, swapping
            ' A(P,C) for B(P,C) is allowed, but swapping it for B(P,D) throws if some link already
            ' joins P and D.
            If Not (oldLink.ParentOldCue Is Value.ParentOldCue AndAlso oldLink.ChildOldCue Is Value.ChildOldCue) AndAlso
                HasLinkForParentAndChild(Value.ParentOldCue, Value.ChildOldCue) Then
                Throw New DuplicateLinkException
            End If
            ' Removal must come first, or Insert's own duplicate check would find the old link
            ' with the same pair and throw. The old link is deactivated, and listeners see a
            ' Remove then an Add rather than a replace.
            RemoveAt(index)
            Insert(index, Value)
        End Set
    End Property

    Public Sub Add(newLink As BaseCueLink) Implements ICollection(Of BaseCueLink).Add
        Insert(_links.Count, newLink)
    End Sub

    Public Sub Insert(index As Integer, newlink As BaseCueLink) Implements IList(Of BaseCueLink).Insert
        ' When the pair already exists nothing changes and no event is raised.
        If HasLinkForParentAndChild(newlink.ParentOldCue, newlink.ChildOldCue) Then
            Throw New DuplicateLinkException
        Else
            _links.Insert(index, newlink)
            ' These hooks let the collection relay the link's dirty and property changes; Remove
            ' and Clear detach them again.
            AddHandler newlink.IsDirtyChanged, AddressOf HandleDirtyChildren
            AddHandler newlink.PropertyChanged, AddressOf HandleUpdatedChildren
            ActivityLog.LogInfo(Me, $"Added {newlink}")
            RaiseEvent IsDirty()
            RaiseEvent LinkAdded(newlink)
            RaiseEvent CollectionChanged(Me, New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, newlink))
        End If
    End Sub

    Public Sub RemoveAt(index As Integer) Implements IList(Of BaseCueLink).RemoveAt
        Remove(_links(index))
    End Sub

    Public Function Remove(oldLink As BaseCueLink) As Boolean Implements ICollection(Of BaseCueLink).Remove
        RemoveHandler oldLink.IsDirtyChanged, AddressOf HandleDirtyChildren
        RemoveHandler oldLink.PropertyChanged, AddressOf HandleUpdatedChildren
        ' For an InputCueLink this detaches it from its Fx, its parent cue and the global link
        ' switch.
        oldLink.Deactivate()
        Remove = _links.Remove(oldLink)
        ActivityLog.LogInfo(Me, $"Removed {oldLink}")
        RaiseEvent IsDirty()
        RaiseEvent LinkRemoved(oldLink)
        RaiseEvent CollectionChanged(Me, New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Remove, oldLink))
    End Function

    Public Sub RemoveLinksByMotor(s As Stagehand)
        ' Iterates a snapshot because Remove alters _links; enumerating the live list while
        ' removing from it would throw.
        For Each link In _links.ToList
            Dim potentialPositionLink = TryCast(link, MotorPositionCueLink)
            ' The motor is matched by reference, unlike FindPositionLinkByMotorId, which matches
            ' by ID.
            If potentialPositionLink IsNot Nothing AndAlso potentialPositionLink.MotorToWatch Is s Then
                Remove(link)
            End If
        Next
    End Sub

    Public Sub RemoveLinksByFx(s As Stagehand)
        For Each link In _links.ToList
            Dim potentialFxLink = TryCast(link, InputCueLink)
            If potentialFxLink IsNot Nothing AndAlso potentialFxLink.FxToWatch Is s Then
                Remove(link)
            End If
        Next
    End Sub

    Public Sub Clear() Implements ICollection(Of BaseCueLink).Clear
        ' The live list can be enumerated here because nothing is removed from it until the loop
        ' ends.
        For Each link As BaseCueLink In _links
            RemoveHandler link.IsDirtyChanged, AddressOf HandleDirtyChildren
            RemoveHandler link.PropertyChanged, AddressOf HandleUpdatedChildren
            link.Deactivate()
        Next
        _links.Clear()
        ActivityLog.LogInfo(Me, "Reset cue links collection")
        ' One Reset notification stands in for per-link removals, so LinkRemoved is not raised for
        ' cleared links.
        RaiseEvent IsDirty()
        RaiseEvent LinkCollectionReset()
        RaiseEvent CollectionChanged(Me, New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

#End Region

#Region "Accessors"

    Public Function Contains(l As BaseCueLink) As Boolean Implements ICollection(Of BaseCueLink).Contains
        Return _links.Contains(l)
    End Function

    Public Function FindPositionLinkByMotorId(mId As Guid) As List(Of MotorPositionCueLink)
        Return _links.OfType(Of MotorPositionCueLink).Where(Function(link) link.MotorToWatch.ID = mId).ToList
    End Function

    Public Function GetLinksForParentCue(parent As OldCue) As List(Of BaseCueLink)
        Return _links.Where(Function(link) link.ParentOldCue Is parent).ToList
    End Function

    Public Function GetParentCueForChildCue(child As OldCue) As OldCue
        ' Takes the first matching link in collection order and yields Nothing when no link has
        ' this child.
        Return _links.Where(Function(l) l.ChildOldCue Is child).FirstOrDefault?.ParentOldCue
    End Function

    Public Sub CopyTo(array() As BaseCueLink, arrayIndex As Integer) Implements ICollection(Of BaseCueLink).CopyTo
        _links.CopyTo(array, arrayIndex)
    End Sub

    Public Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of BaseCueLink) Implements IEnumerable(Of BaseCueLink).GetEnumerator
        Return _links.GetEnumerator
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _links.GetEnumerator
    End Function

    Public Function IndexOf(l As BaseCueLink) As Integer Implements IList(Of BaseCueLink).IndexOf
        Return _links.IndexOf(l)
    End Function

    Private Function HasLinkForParentAndChild(parent As OldCue, child As OldCue) As Boolean
        For Each link In _links
            ' Linear scan comparing both cues by reference; with no links it returns False.
            If link.ParentOldCue Is parent And link.ChildOldCue Is child Then Return True
        Next
        Return False
    End Function

#End Region

#Region "Event Handlers"

    Private Sub HandleDirtyChildren(sender As IPersistable)
        ' The dirty change of any held link surfaces as the collection's IsDirty, without saying
        ' which link.
        RaiseEvent IsDirty()
    End Sub

    Private Sub HandleUpdatedChildren(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent LinkUpdated(sender, e)
    End Sub

#End Region

End Class
End Namespace
