' Keeps an ordered list of cue links that refuses two links with the same parent and child cue.
' Every change is reported through its own events plus INotifyCollectionChanged. Insert is the one
' entry point for adding, since Add and the indexer's setter route through it. Single links leave
' through Remove, which RemoveAt, the indexer's setter and the motor and fx removals all call, so
' handler wiring, logging and IsDirty stay consistent. While a link is held, its IsDirtyChanged
' and PropertyChanged are relayed as IsDirty and LinkUpdated; removal detaches those handlers and
' deactivates the link.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Public Class CueLinkCollection
    Implements IList(Of CueLinks.BaseCueLink)
    Implements INotifyCollectionChanged

    Public Event LinkAdded(ByVal link As CueLinks.BaseCueLink)
    Public Event LinkRemoved(ByVal link As CueLinks.BaseCueLink)
    Public Event LinkCollectionReset()
    Public Event IsDirty()
    Public Event LinkUpdated(ByVal link As CueLinks.BaseCueLink, ByVal e As PropertyChangedEventArgs)
    Public Event CollectionChanged(ByVal sender As Object, ByVal obj As NotifyCollectionChangedEventArgs) Implements INotifyCollectionChanged.CollectionChanged

    ''' <summary>
    ''' Backing store; duplicate parent/child pairs are kept out by Insert, not by the list itself.
    ''' </summary>
    Private ReadOnly _links As New List(Of CueLinks.BaseCueLink)

    ''' <summary>
    ''' Has no setter, so it is always False.
    ''' </summary>
    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of CueLinks.BaseCueLink).IsReadOnly
    Public ReadOnly Property Count As Integer Implements ICollection(Of CueLinks.BaseCueLink).Count
        Get
            Return _links.Count
        End Get
    End Property

    Public Property Item(index As Integer) As CueLinks.BaseCueLink Implements IList(Of CueLinks.BaseCueLink).Item
        Get
            Return _links.Item(index)
        End Get
        Set(value As CueLinks.BaseCueLink)
            Dim oldLink As CueLinks.BaseCueLink = _links.Item(index)
            ' Assigning the link already at that slot is a no-op, so no remove or add events fire.
            If value Is oldLink Then Exit Property
            ' The duplicate check is skipped when the new link keeps the old pair, because the old
            ' link still sits in the list and would match. For example, replacing A→B with another
            ' A→B passes here, and Insert's own check then runs after the old link is gone.
            If (value.ParentCue IsNot oldLink.ParentCue OrElse value.ChildCue IsNot oldLink.ChildCue) AndAlso HasLinkForParentAndChild(value.ParentCue, value.ChildCue) Then
                Throw New Exceptions.DuplicateLinkException
            End If
            ' Replacement is a remove then an insert, so listeners see a Remove and an Add rather
            ' than a Replace, and the old link is deactivated.
            RemoveAt(index)
            Insert(index, value)
        End Set
    End Property

    Public Sub Add(newLink As CueLinks.BaseCueLink) Implements ICollection(Of CueLinks.BaseCueLink).Add
        Insert(_links.Count, newLink)
    End Sub

    Public Sub Insert(index As Integer, newlink As CueLinks.BaseCueLink) Implements IList(Of CueLinks.BaseCueLink).Insert
        ' Matching is by reference on both cues, so links A→B and B→A are distinct and both
        ' allowed.
        If HasLinkForParentAndChild(newlink.ParentCue, newlink.ChildCue) Then
            Throw New Exceptions.DuplicateLinkException
        End If

        _links.Insert(index, newlink)
        ' Subscriptions are made only after the list insert succeeds; Remove and Clear undo them.
        AddHandler newlink.IsDirtyChanged, New IPersistable.IsDirtyChangedEventHandler(AddressOf HandleDirtyChildren)
        AddHandler newlink.PropertyChanged, New PropertyChangedEventHandler(AddressOf HandleUpdatedChildren)

        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Added " & newlink.ToString, TraceEventType.Information))
        RaiseEvent IsDirty()
        RaiseEvent LinkAdded(newlink)
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, newlink))

    End Sub


    Public Sub RemoveAt(index As Integer) Implements IList(Of CueLinks.BaseCueLink).RemoveAt
        Remove(_links.Item(index))
    End Sub


    Public Function Remove(oldLink As CueLinks.BaseCueLink) As Boolean Implements ICollection(Of CueLinks.BaseCueLink).Remove
        RemoveHandler oldLink.IsDirtyChanged, AddressOf HandleDirtyChildren
        RemoveHandler oldLink.PropertyChanged, AddressOf HandleUpdatedChildren
        ' The link is deactivated before it leaves the list, so it stops reacting to its cues.
        oldLink.Deactivate()

        Dim result As Boolean = _links.Remove(oldLink)

        ' Logging and all three events happen whether or not the link was found; only the return
        ' value tells the caller.
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Removed " & oldLink.ToString, TraceEventType.Information))

        RaiseEvent IsDirty()
        RaiseEvent LinkRemoved(oldLink)
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, oldLink))

        Return result
    End Function
    Public Sub RemoveLinksByMotor(ByVal s As Stagehand)
        ' ToList snapshots the links because Remove changes _links during the loop.
        For Each link In _links.ToList
            Dim motorLink As CueLinks.MotorPositionCueLink = TryCast(link, CueLinks.MotorPositionCueLink)
            If Not motorLink Is Nothing AndAlso motorLink.MotorToWatch Is s Then Remove(link)
        Next
    End Sub
    Public Sub RemoveLinksByFx(ByVal s As Stagehand)
        For Each link In _links.ToList
            Dim FxLink As CueLinks.InputCueLink = TryCast(link, CueLinks.InputCueLink)
            If Not FxLink Is Nothing AndAlso FxLink.FxToWatch Is s Then Remove(link)
        Next
    End Sub

    Public Sub Clear() Implements ICollection(Of CueLinks.BaseCueLink).Clear
        ' Each link is unhooked and deactivated one by one, but only a single Reset event is
        ' raised, not a Remove per link.
        For Each link In _links
            RemoveHandler link.IsDirtyChanged, AddressOf HandleDirtyChildren
            RemoveHandler link.PropertyChanged, AddressOf HandleUpdatedChildren
            link.Deactivate()
        Next
        _links.Clear()

        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Reset cue links collection", TraceEventType.Information))
        RaiseEvent IsDirty()
        RaiseEvent LinkCollectionReset()
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Function Contains(l As CueLinks.BaseCueLink) As Boolean Implements ICollection(Of CueLinks.BaseCueLink).Contains
        Return _links.Contains(l)
    End Function

    Public Function FindPositionLinkByMotorId(ByVal mId As Guid) As List(Of CueLinks.MotorPositionCueLink)
        ' Returns the position links whose watched motor has this ID, or an empty list when none
        ' match.
        Return _links.OfType(Of CueLinks.MotorPositionCueLink).Where(Function(ByVal link As CueLinks.MotorPositionCueLink)
                                                                         Return link.MotorToWatch.ID = mId
                                                                     End Function).ToList

    End Function

    Public Function GetLinksForParentCue(ByVal parent As Cue) As List(Of CueLinks.BaseCueLink)
        ' Matches by reference and returns a new list, so callers can remove links while iterating
        ' it.
        Return _links.Where(Function(link As CueLinks.BaseCueLink)
                                Return link.ParentCue Is parent
                            End Function).ToList

    End Function


    Public Sub CopyTo(array() As CueLinks.BaseCueLink, arrayIndex As Integer) Implements ICollection(Of CueLinks.BaseCueLink).CopyTo
        _links.CopyTo(array, arrayIndex)
    End Sub

    Public Function IEnumerable_GetEnumerator() As IEnumerator(Of CueLinks.BaseCueLink) Implements IEnumerable(Of CueLinks.BaseCueLink).GetEnumerator
        Return _links.GetEnumerator
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _links.GetEnumerator
    End Function

    Public Function IndexOf(ByVal l As CueLinks.BaseCueLink) As Integer Implements IList(Of CueLinks.BaseCueLink).IndexOf
        Return _links.IndexOf(l)
    End Function

    ''' <summary>
    ''' Linear scan, so the cost of every Insert grows with the number of links held.
    ''' </summary>
    Private Function HasLinkForParentAndChild(ByVal parent As Cue, ByVal child As Cue) As Boolean
        For Each link In _links
            If link.ParentCue Is parent And link.ChildCue Is child Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub HandleDirtyChildren(ByVal sender As IPersistable)
        RaiseEvent IsDirty()
    End Sub

    Private Sub HandleUpdatedChildren(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent LinkUpdated(sender, e)
    End Sub

End Class
