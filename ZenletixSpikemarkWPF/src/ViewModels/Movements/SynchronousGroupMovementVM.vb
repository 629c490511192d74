' Keeps a list of child view models in step with the MotorMovement children of a group movement.
' The constructor builds a child VM for each existing child, then subscribes to the group's
' Children collection so later changes flow through CreateChild and RemoveChild. Children that are
' not MotorMovements never get a VM. GetEditorVM hands this VM to a new editor that works on the
' same group.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

Namespace ViewModels.Movements

<Serializable>
Public Class SynchronousGroupMovementVM
    Inherits MovementVM

    Public Sub New(ByVal movement As GroupMovement, ByVal stagehandSource As IList(Of Stagehands.StagehandVM), ByVal pbManager As IPlaybackManager, Optional ByVal isReadOnly As Boolean = False)
        MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
        Me._BackingGroupMovement = movement
        Me._childrenVm = New ObservableCollection(Of SynchronousGroupChildMovementVM)
        For Each child In Me.BackingGroupMovement.Children
            Me.CreateChild(child)
        Next
        AddHandler Me.BackingGroupMovement.Children.CollectionChanged, AddressOf Me.HandleBackingChildrenCollectionChanged
    End Sub

    ''' <summary>
    ''' The initializer passes Me, so each instance gets a paste command tied to itself.
    ''' </summary>
    Public Overrides Property PasteCmd As Windows.Input.ICommand = New Commands.CueCommands.PasteSameGoableCommand(Of SynchronousGroupMovementVM)(Me)

    Private _BackingGroupMovement As GroupMovement
    Public ReadOnly Property BackingGroupMovement As GroupMovement
        Get
            Return Me._BackingGroupMovement
        End Get
    End Property

    Private _childrenVm As ObservableCollection(Of SynchronousGroupChildMovementVM)
    Public ReadOnly Property ChildrenVm As ObservableCollection(Of SynchronousGroupChildMovementVM)
        Get
            Return Me._childrenVm
        End Get
    End Property

    Public Overrides Function GetEditorVM() As BaseGoableEditorVM
        Return New SynchronousGroupMovementEditorVM(Me.PlaybackManager, Me)
    End Function

    ''' <summary>
    ''' Each MotorMovement child gets a VM carrying this parent, the stagehand list, the playback
    ''' manager and the read-only flag, appended to ChildrenVm; other children are skipped.
    ''' </summary>
    Private Sub CreateChild(ByVal child As IGoable)
        Dim movChild As MotorMovement = TryCast(child, MotorMovement)
        If movChild IsNot Nothing Then
            Me.ChildrenVm.Add(New SynchronousGroupChildMovementVM(Me, movChild, Me.StagehandVMSource, Me.PlaybackManager, Me._isReadOnly))
        End If
    End Sub

    Private _showMotorPositionAsPreviousPosition As Boolean = False
    Public Property ShowMotorPositionAsPreviousPosition As Boolean
        Get
            Return _showMotorPositionAsPreviousPosition
        End Get
        Set(value As Boolean)
            _showMotorPositionAsPreviousPosition = value
            ' Applied to the child VMs present when the value is set; CreateChild passes nothing
            ' for it.
            For Each child As SynchronousGroupChildMovementVM In Me.ChildrenVm
                child.ShowMotorPositionAsPreviousPosition = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Looks the VM up by Guid. When none matches, Nothing is passed to Remove, which returns False
    ''' and leaves the collection unchanged.
    ''' </summary>
    Private Sub RemoveChild(ByVal child As IGoable)
        Dim movChild As MotorMovement = TryCast(child, MotorMovement)
        If movChild IsNot Nothing Then
            Dim toRem = Me.FindVmFromMovement(movChild)
            Me.ChildrenVm.Remove(toRem)
        End If
    End Sub

    ''' <summary>
    ''' Matches by Guid rather than by reference, over a snapshot of ChildrenVm, and returns the
    ''' first match or Nothing.
    ''' </summary>
    Public Function FindVmFromMovement(ByVal move As SpikemarkCore.Movements.MotorMovement) As SynchronousGroupChildMovementVM
        Dim foundVm = (From childVm In Me.ChildrenVm.ToList
                       Where childVm.BackingMotorMovement.Guid = move.Guid).FirstOrDefault
        Return foundVm
    End Function


    ''' <summary>
    ''' Add, Remove, Replace and Reset are mirrored; Add and Remove may carry several items.
    ''' </summary>
    Private Sub HandleBackingChildrenCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Reset Then
            Me.ChildrenVm.Clear()
            For Each child In Me.BackingGroupMovement.Children
                Me.CreateChild(child)
            Next
        End If
        ' New VMs are appended, and e.NewStartingIndex is not used. For Replace, the new VM is
        ' added before the old one is removed. If both share a Guid, FindVmFromMovement still
        ' finds the older VM first and removes it.
        If e.Action = NotifyCollectionChangedAction.Add OrElse e.Action = NotifyCollectionChangedAction.Replace Then
            For Each child In e.NewItems
                Me.CreateChild(child)
            Next
        End If
        If e.Action = NotifyCollectionChangedAction.Remove OrElse e.Action = NotifyCollectionChangedAction.Replace Then
            For Each child In e.OldItems
                Me.RemoveChild(child)
            Next
        End If
    End Sub

End Class

End Namespace
