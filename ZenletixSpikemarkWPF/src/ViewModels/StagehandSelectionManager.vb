Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports ZENLETIX.DataStructures

Namespace ViewModels

''' <summary>
''' This class deals with filtering child items of TileControls so that we can't select children in the 
''' tile before selecting their parent.  Right now it is pretty simple in functionality but can be 
''' updated later to handle multiple selections and ``ranges'' of children
''' </summary>
Public Class StagehandSelectionManager
    Implements IStagehandSelectionManager
    Implements INotifyPropertyChanged


    Private _stagehandVMs As UniqueObservableList(Of StagehandVM)


    ''' <summary>
    ''' Creates a new selection manager for the given collecton of stagehand viewmodels.  All of the stagehand parent-child relationships are managed by this class, so that the collection can be passed into any Tile as a selection parameter
    ''' that will deal with filtering child stagehand selection properly.  The backing collection that this class encapsulates should be considered a
    ''' ``Read Only'' collection.
    ''' </summary>
    ''' <param name="stagehandVMs">A unique, observable collection containing the stagehands to which children should be selected by this class</param>
    Sub New(stagehandVMs As UniqueObservableList(Of StagehandVM))
        ' The source list is kept by reference, not copied, so its later changes reach this
        ' manager through the handler below. The subscription keeps this manager reachable for as
        ' long as the source list is.
        _stagehandVMs = stagehandVMs

        'If the source collection of stagehands changes then deal with it on our end
        AddHandler _stagehandVMs.CollectionChanged, AddressOf OriginatingStagehandCollectionChanged

        ' The backing field is set before the handler is attached through the read-only property,
        ' which only returns this field.
        _SelectedStagehands = New ObservableCollection(Of StagehandVM)()

        'Whenver the actual collection of selected stagehands changes we need to deal with it by updating the ``SelectedStagehand'' property
        AddHandler SelectedStagehands.CollectionChanged, AddressOf UpdateSingleSelectionFromSelectionCollection
    End Sub


    ''' <summary>
    ''' This function handles the situation in which the collection of stagehands contained by another viewmodel changes.  This can include the emptying of that parent collection,
    ''' the addition of a new stagehand to that collection, or the removal of a stagehand vm from the collection.  If a stagehand VM is removed but is selected, it must be removed
    ''' from the selection.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OriginatingStagehandCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

        ' Additions, moves and replacements in the source list leave the selection unchanged, and
        ' a new stagehand starts out unselected.
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
            Case NotifyCollectionChangedAction.Move
            Case NotifyCollectionChangedAction.Replace


            'Whenever the original stagehand collection is cleared, so too should the selection be
            Case NotifyCollectionChangedAction.Reset
                ' Clearing the selection raises its own Reset, so the IsSelected flags are reset
                ' through UpdateSingleSelectionFromSelectionCollection.
                SelectedStagehands.Clear()

            'If a stagehand is being removed then we need to remove it from the selection collection
            Case NotifyCollectionChangedAction.Remove
                SelectedStagehands.Remove(e.OldItems(0))

        End Select
    End Sub

    ''' <summary>
    ''' Hooked into the list of selected stagehands as a way to rebuild the ``SelectedStagehand'' property when that property for some reason changes
    ''' </summary>
    ''' <param name="sender">The object that triggered the event</param>
    ''' <param name="e">The changes that happened to the list of selected stagehands</param>
    ''' <remarks>The changes to the list selection list need to be reflected in the ``SelectedStagehands'' property value</remarks>
    Private Sub UpdateSingleSelectionFromSelectionCollection(sender As Object, e As NotifyCollectionChangedEventArgs)

        ' IsSelected on each stagehand is kept in step with membership in SelectedStagehands, and
        ' SelectedStagehand is re-notified because its first item may have changed.
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                SetSelectedFlag(e.NewItems, True)
                NotifyPropertyChanged("SelectedStagehand")


            Case NotifyCollectionChangedAction.Remove
                SetSelectedFlag(e.OldItems, False)
                NotifyPropertyChanged("SelectedStagehand")


            Case NotifyCollectionChangedAction.Reset
                ' A Reset on the selection does not list the removed items, so every stagehand in
                ' the source list is unflagged, not only the ones that were selected.
                SetSelectedFlag(_stagehandVMs, False)
                NotifyPropertyChanged("SelectedStagehand")


                'Otherwise the changes being made to the selection collection must be ignored
            Case NotifyCollectionChangedAction.Replace
            Case NotifyCollectionChangedAction.Move

        End Select
    End Sub


    Private Sub SetSelectedFlag(items As IList, flag As Boolean)
        For Each itm As Object In items
            ' The event's item lists are untyped, so anything that is not a StagehandVM is
            ' skipped.
            If TypeOf itm Is StagehandVM Then
                CType(itm, StagehandVM).IsSelected = flag
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns the first element of the list or nothing if the list has no elements
    ''' </summary>
    ''' <value>The first selected stagehand or nothing if no selection is made</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectedStagehand As StagehandVM Implements IStagehandSelectionManager.SelectedStagehand
        Get
            ' The first selected stagehand stands for the single selection, and an empty selection
            ' gives Nothing.
            If SelectedStagehands.Any Then
                Return SelectedStagehands.Item(0)
            End If

            Return Nothing
        End Get

        Set(value As StagehandVM)
            ' Clear raises a Reset, which unflags every source stagehand and notifies
            ' SelectedStagehand, and the add below notifies again. With the selection empty, the
            ' family checks always pass, so a non-Nothing value always ends up as the only
            ' selection.
            SelectedStagehands.Clear()

            If Not IsNothing(value) Then AddToSelection(value)
        End Set
    End Property

    ''' <summary>
    ''' Contains the list of stagehandvms that are currently selected in this selction manager.  A child is not added
    ''' while its parent is selected, nor a parent while one of its children is selected
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Dim _SelectedStagehands As ObservableCollection(Of StagehandVM)
    Public ReadOnly Property SelectedStagehands As ObservableCollection(Of StagehandVM) Implements IStagehandSelectionManager.SelectedStagehands
        Get
            Return _SelectedStagehands
        End Get
    End Property

    Public Sub SelectSingleStagehand(index As Integer) Implements IStagehandSelectionManager.SelectSingleStagehand
        ' An out-of-range index is ignored and leaves the selection as it was. For example, with 3
        ' stagehands, index 3 or -1 does nothing.
        If index > _stagehandVMs.Count - 1 OrElse index < 0 Then Exit Sub

        Me.SelectSingleStagehand(_stagehandVMs.Item(index))
    End Sub

    ''' <summary>
    ''' Sets the given stagehand to be the only selected stagehand
    ''' </summary>
    ''' <param name="stagehand">A stagehandVM to set as the selection</param>
    ''' <remarks></remarks>
    Public Sub SelectSingleStagehand(stagehand As StagehandVM) Implements IStagehandSelectionManager.SelectSingleStagehand
        Me.SelectedStagehand = stagehand
    End Sub


    ''' <summary>
    ''' If the child has a parent, then the parent is added to the selection.
    ''' This does not change anything if the child does not have a parent
    ''' </summary>
    ''' <param name="child">The StagehandVM whose parent to select if it has one</param>
    ''' <remarks></remarks>
    Public Sub AddParentToSelection(child As StagehandVM) Implements IStagehandSelectionManager.AddParentToSelection
        If child.HasParent Then
            ' If a motor of this group, such as the child itself, is already selected,
            ' AddToSelection refuses the group and nothing changes.
            Me.AddToSelection(child.ParentVm)
        End If
    End Sub

    ''' <summary>
    ''' Returns True if any motor of the given group is in the selection
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ChildIsInSelection(parent As MotorGroupVM) As Boolean
        Return parent.Motors.ToList().Any(Function(child) SelectedStagehands.Contains(child))
    End Function


    ''' <summary>
    ''' Adds the given stagehand to the selection if we can appropriately add it to the selection.  A stagehand 
    ''' is appropriate IF it is not already selected and no other member of its ``family tree'' is already contained 
    ''' in the selection.  The test for existance in the family tree becomes more complicated as we implement more 
    ''' layers of children for each type of stagehand
    ''' </summary>
    ''' <param name="stagehand"></param>
    ''' <remarks></remarks>
    Public Sub AddToSelection(stagehand As StagehandVM) Implements IStagehandSelectionManager.AddToSelection
        'For the current inmplementation, we know that children can only have one parent, and cannot have any children themselves
        'If the stagehand has a parent then we need to know if that parent is already selected, because if it is we should
        'not let the child be selected
        If Not (stagehand.HasParent And SelectedStagehands.Contains(stagehand.ParentVm)) Then

            'For the parent, we know that it cannot have a parent, but it can have children.  If the stagehand being selected
            'has children then we need to check to see if any of its children are seelcted.  If any are selected then we
            'cannot select this stagehand
            If Not stagehand.HasChildren OrElse Not DirectCast(stagehand, MotorGroupVM).Motors.ToList().Any(Function(child) SelectedStagehands.Contains(child)) Then

                'If it can be added then add it
                If Not SelectedStagehands.Contains(stagehand) Then
                    SelectedStagehands.Add(stagehand)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Removes the given stagehand from the selection if it exists in the collection
    ''' </summary>
    ''' <param name="stagehand">A stagehandVM object to remove from the selection</param>
    ''' <remarks></remarks>
    Public Sub RemoveFromSelection(stagehand As StagehandVM) Implements IStagehandSelectionManager.RemoveFromSelection
        SelectedStagehands.Remove(stagehand)
    End Sub

    ''' <summary>
    ''' Removes all StagehandVM objects from the selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearSelection() Implements IStagehandSelectionManager.ClearSelection
        SelectedStagehands.Clear()
    End Sub

    ''' <summary>
    ''' Returns True if the given StagehandVM is selected in the selection list
    ''' </summary>
    ''' <param name="stagehand">A stagehandVM to check for selection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StagehandIsSelected(stagehand As StagehandVM) As Boolean Implements IStagehandSelectionManager.StagehandIsSelected
        Return SelectedStagehands.Contains(stagehand)
    End Function


    ''' <summary>
    ''' Callers here pass the name explicitly, because from inside an event handler the caller name
    ''' would be the handler's own.
    ''' </summary>
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#Region "INotifyPropertyChanged Implementation"

    ''' <summary>
    ''' Event raised when a property on this selection manager is changed
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
End Class

End Namespace
